' Handles the main window's ribbon: the application menu (open video, print, settings, video
' status, picture settings), file actions on the picture list, the always-on-top toggle, and
' playback for both a video file in VideoMediaElement and a live TV source through
' liveTVServices_TV. Handlers that open a dialog or message box first lower Topmost and restore it
' from the on-top checkbox in a Finally block. Playback state lives in the shared flags
' m_bMediaElement_IsVisible/IsPlaying/IsPaused and m_bHauppauge_IsVisible/IsPaused; handlers
' update them and then call SetEnabled to refresh the controls. ShowPosition and the position
' slider handler coordinate through m_bNoRecurrency so slider values set from code do not seek.
' Most exceptions are caught and dropped without a message.
Imports Microsoft.Win32
Imports System.IO
Imports System.IO.Ports
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports WinTVPublic

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Private members - WinTV"

    ' WinTV library information

#End Region

#Region "Private members - General: lists, counters, flags, ..."

    ' Status of WinTV object

    ' Status of MediaElement object

    ' Image settings

    ' Prevents recursion when the position slider is set from code

    ' Currently active image

#End Region

#Region "Controls"

#End Region

#Region "Private functions - Ribbon - Application menu"

    ''' <summary>
    ''' Lowers Topmost so the file dialog cannot end up behind this window. The Finally block
    ''' restores Topmost from the on-top checkbox even if OpenVideoFile throws. The inner Try is
    ''' there because IsChecked is a nullable Boolean, and .Value throws when it holds no value.
    ''' </summary>
    Private Sub RibbonApplicationMenuMenuItem_Video_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Try
            Me.Topmost = False
            OpenVideoFile()
        Catch ex As Exception
        Finally
            Try
                Me.Topmost = Me.checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked.Value
            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same Topmost pattern as the video item, around PrintPictureFile. The ribbon Print
    ''' button calls the same method directly and does not touch Topmost.
    ''' </summary>
    Private Sub RibbonApplicationMenuMenuItem_Print_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' Hergebruikt code van Button_RibbonTab_Start_File_Print_Click()

        Try
            Me.Topmost = False
            PrintPictureFile()
        Catch ex As Exception
        Finally
            Try
                Me.Topmost = Me.checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked.Value
            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same lower-then-restore Topmost pattern as the other menu items, here around the
    ''' settings window.
    ''' </summary>
    Private Sub RibbonApplicationMenuMenuItem_Settings_Channels_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Try
            Me.Topmost = False
            OpenFormSettings()
        Catch ex As Exception
        Finally
            Try
                Me.Topmost = Me.checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked.Value
            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Without serviceFactory only a "not available" box is shown. Otherwise the text starts with a
    ''' header, gets a signal line only when liveTVServices_TV exists, and ends with whatever
    ''' GetSystemStatus returns.
    ''' </summary>
    Private Sub RibbonApplicationMenuMenuItem_Settings_Video_Status_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Try
            Me.Topmost = False

            If Me.serviceFactory Is Nothing Then
                Dim strResult = "Status van de videoverbinding niet beschikbaar."
                MessageBox.Show(Me, strResult, Application.Current.Resources("applicationTitle"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk, MessageBoxResult.OK)
            Else
                Dim strResult = "Status van de videoverbinding:" & Environment.NewLine & Environment.NewLine
                If Not Me.liveTVServices_TV Is Nothing Then
                    ' HasSignal decides between the two Dutch lines. Each line ends with a blank
                    ' line so the system status text below stays visually separate.
                    If Me.liveTVServices_TV.HasSignal() Then
                        strResult &= "- Er is TV signaal" & Environment.NewLine & Environment.NewLine
                    Else
                        strResult &= "- Er is geen TV signaal" & Environment.NewLine & Environment.NewLine
                    End If
                End If
                strResult &= Me.serviceFactory.GetSystemStatus()
                MessageBox.Show(Me, strResult, Application.Current.Resources("applicationTitle"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk, MessageBoxResult.OK)
            End If
        Catch ex As Exception
        Finally
            Try
                Me.Topmost = Me.checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked.Value
            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' There are three distinct "not available" cases: no serviceFactory, no liveTVServices_TV (the
    ''' user is told to reactivate the picture), and no ProcAmp interface. Unlike the other menu
    ''' handlers, the Catch shows ex.Message to the user.
    ''' </summary>
    Private Sub RibbonApplicationMenuMenuItem_Settings_Video_Picture_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Try
            If Me.serviceFactory Is Nothing Then
                Dim strResult = "Instellingen videobeeld zijn niet beschikbaar."
                MessageBox.Show(Me, strResult, Application.Current.Resources("applicationTitle"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk, MessageBoxResult.OK)
            Else
                If Not Me.liveTVServices_TV Is Nothing Then
                    ' GetProcAmp can return Nothing, so the window is only built when the capture
                    ' source exposes picture controls.
                    Dim ProcAmp As IProcAmpControl = Me.liveTVServices_TV.GetProcAmp()
                    If Not ProcAmp Is Nothing Then
                        ' Topmost is lowered only on the path that opens a window. The message
                        ' boxes are owned by Me, so they appear above it anyway.
                        Me.Topmost = False
                        Dim ProcAmpWindow = New windowProcAmp(ProcAmp)
                        ' ShowDialog blocks until the ProcAmp window closes. The Finally block
                        ' therefore restores Topmost only after the user is done.
                        ProcAmpWindow.ShowDialog()
                    Else
                        Dim strResult = "Instellingen videobeeld zijn niet beschikbaar."
                        MessageBox.Show(Me, strResult, Application.Current.Resources("applicationTitle"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk, MessageBoxResult.OK)
                    End If
                Else
                    Dim strResult = "Instellingen videobeeld zijn niet beschikbaar." & Environment.NewLine & Environment.NewLine
                    strResult &= "Heractiveer het videobeeld en open beeldintellingen opnieuw."
                    MessageBox.Show(Me, strResult, Application.Current.Resources("applicationTitle"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk, MessageBoxResult.OK)
                End If
            End If
        Catch ex As Exception
            Dim strResult = "Instellingen videobeeld zijn niet beschikbaar." & Environment.NewLine & Environment.NewLine
            strResult &= ex.Message
            MessageBox.Show(Me, strResult, Application.Current.Resources("applicationTitle"), System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Asterisk, MessageBoxResult.OK)
        Finally
            Try
                Me.Topmost = Me.checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked.Value
            Catch ex As Exception
            End Try
        End Try

    End Sub

#End Region

#Region "Private functions - Ribbon - File"

    ''' <summary>
    ''' Puts the selected picture's full path on the clipboard as a file drop list rather than as
    ''' image data, so pasting elsewhere copies the file itself. Clear runs first so no older
    ''' clipboard formats remain. With nothing selected the clipboard is left untouched.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_File_Copy_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Try
            Dim pictureSelectedItem = CType(Me.listCurrentPictures.SelectedItem, Request.CurrentPicture)
            If (pictureSelectedItem IsNot Nothing) Then
                Clipboard.Clear()
                Clipboard.SetFileDropList(New System.Collections.Specialized.StringCollection() From {pictureSelectedItem.ListBoxPicture_URL_FullPath})
            End If
        Catch ex2 As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Removes the selected entry from currentPictures and clears the displayed image. No file on
    ''' disk is deleted here.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_File_Delete_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Try
            Dim pictureSelectedItem = CType(Me.listCurrentPictures.SelectedItem, Request.CurrentPicture)
            If Not (pictureSelectedItem Is Nothing) Then

                Me.currentPictures.Remove(pictureSelectedItem)
                imgImage.Source = Nothing

                ' When a video file was being shown, it is stopped and hidden, and all three
                ' MediaElement flags are reset together. This keeps SetEnabled and the playback
                ' handlers consistent.
                If Me.m_bMediaElement_IsVisible Then
                    Me.VideoMediaElement.Stop()
                    Me.VideoMediaElement.Visibility = Visibility.Hidden
                    Me.m_bMediaElement_IsPlaying = False
                    Me.m_bMediaElement_IsVisible = False
                    Me.m_bMediaElement_IsPaused = False
                End If

            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub Button_RibbonTab_Start_File_Open_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        OpenPictureFile()
    End Sub

    ''' <summary>
    ''' Pastes either bitmap data or a list of files from the clipboard. The status label is set to
    ''' a marker text, and the Finally block appends "gereed" only if the label still holds that
    ''' exact text. A "no image" message set during the paste therefore stays visible.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_File_Paste_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim bPictureSet As Boolean = False

        Try
            lblStatusbar_CurrentStatus.Content = "Plakken vanuit het klembord..."

            ' Bitmap data has no file behind it, so it is first written to a temporary file whose
            ' path can be loaded through a Uri and stored in the list.
            If (Clipboard.ContainsImage() = True) Then

                ' **************************************************
                ' Add tempory file from clipboard to application
                ' **************************************************
                ' Source: https://docs.microsoft.com/en-us/dotnet/api/system.drawing.imaging.imageformat?view=net-5.0

                Dim imageTemp As System.Drawing.Image = My.Computer.Clipboard.GetImage
                Dim strPictureFileName As String = GetTempPictureName(".png") ' Use a format that provides a lossles compression
                ' An empty name from GetTempPictureName is treated as an error: nothing is saved,
                ' added or selected, but the clipboard is still cleared below.
                If (strPictureFileName = String.Empty) Then
                    ' Do none (error)
                Else
                    imageTemp.Save(strPictureFileName, System.Drawing.Imaging.ImageFormat.Png) ' Use a format that provides a lossles compression
                    ' The System.Drawing image is disposed right after saving because only the PNG
                    ' file is used from here on.
                    imageTemp.Dispose()
                    Try
                        ' Creating the BitmapImage doubles as a check that the saved file is a
                        ' loadable picture. Only when it succeeds is bPictureSet raised and the
                        ' entry added.
                        Me.imgImage.Source = New BitmapImage(New Uri(strPictureFileName))
                        ' Set Flags
                        bPictureSet = True
                    Catch ex As Exception
                    End Try

                    ' The list icon is a relative resource, "Images/picturemanager_" plus
                    ' m_strLargeImageSource plus ".png". The full path is stored both as the list
                    ' path and as the source path.
                    If (bPictureSet = True) Then

                        ' Add picture to listbox
                        Me.currentPictures.Add(New Request.CurrentPicture With {.ListBoxPicture_URL_FullPath = strPictureFileName, .Source_URL_FullPath = strPictureFileName, .Type = "Foto", .CurrentImage = New BitmapImage(New Uri("Images/picturemanager_" + Me.m_strLargeImageSource + ".png", UriKind.Relative))})
                    Else
                        lblStatusbar_CurrentStatus.Content = "Het klembord bevat geen afbeelding"
                    End If

                    ' Update listbox
                    If Me.currentPictures.Count > 0 Then
                        ' Rebinds the list, selects the last item (the one just added), and
                        ' scrolls to it. UpdateLayout runs before ScrollIntoView so the item
                        ' container exists. If the add failed but the list already had entries,
                        ' the previous last entry is selected instead.
                        With Me.listCurrentPictures
                            .ItemsSource = Me.currentPictures
                            .Items.Refresh()
                            .Visibility = Visibility.Visible
                            .SelectedItem = Me.currentPictures.Item(Me.currentPictures.Count - 1)
                            .IsSynchronizedWithCurrentItem = True
                            .BringIntoView()
                            .UpdateLayout()
                            .ScrollIntoView(.SelectedItem)

                            If Me.TabSource.SelectedIndex <> TabNames.TabName_Photo Then
                                Me.TabSource.SelectedIndex = TabNames.TabName_Photo
                            End If

                            ' *** Get picture ***

                            Dim pictureSelectedItem = CType(.SelectedItem, Request.CurrentPicture)
                            If (pictureSelectedItem IsNot Nothing) Then
                                Me.imgImage.Visibility = Visibility.Visible
                                ' The image is reloaded from the selected entry's path, not reused
                                ' from the earlier test load. What is shown therefore always
                                ' matches the list selection.
                                Me.imgImage.Source = New BitmapImage(New Uri(pictureSelectedItem.ListBoxPicture_URL_FullPath))
                                ' Activate tab "Start"
                                If Me.TabSource.SelectedIndex <> TabNames.TabName_Photo Then
                                    Me.TabSource.SelectedIndex = TabNames.TabName_Photo
                                End If
                            Else
                                Me.imgImage.Visibility = Visibility.Hidden
                            End If
                        End With
                    End If
                End If

                ' The clipboard is cleared after every paste, whatever its contents. Pasting a
                ' second time does nothing until something new is copied.
                Clipboard.Clear()
            ElseIf (Clipboard.ContainsFileDropList() = True) Then

                ' bPictureSet is reset for each file so one successful file cannot mark a later
                ' failing one as valid. Example: with a.jpg, notes.txt and b.png on the clipboard,
                ' a and b are added and b ends up selected. The status still shows "no image" from
                ' notes.txt, because no later step replaces it.
                For Each strFile As String In Clipboard.GetFileDropList
                    bPictureSet = False

                    ' **************************************************
                    ' Add original file from clipboard to application
                    ' **************************************************
                    Try
                        ' Each file is loaded through BitmapImage purely to test whether it is a
                        ' picture. The original file is referenced in place, not copied to a
                        ' temporary location.
                        Me.imgImage.Source = New BitmapImage(New Uri(strFile))
                        bPictureSet = True
                    Catch ex As Exception
                    End Try

                    If (bPictureSet = True) Then

                        ' Add picture to listbox
                        Me.currentPictures.Add(New Request.CurrentPicture With {.ListBoxPicture_URL_FullPath = strFile, .Source_URL_FullPath = strFile, .Type = "Foto", .CurrentImage = New BitmapImage(New Uri("Images/picturemanager_" + Me.m_strLargeImageSource + ".png", UriKind.Relative))})
                    Else
                        lblStatusbar_CurrentStatus.Content = "Het klembord bevat geen afbeelding"
                    End If
                Next

                ' Update listbox
                If Me.currentPictures.Count > 0 Then
                    With Me.listCurrentPictures
                        .ItemsSource = Me.currentPictures
                        .Items.Refresh()
                        .Visibility = Visibility.Visible
                        .SelectedItem = Me.currentPictures.Item(Me.currentPictures.Count - 1)
                        .IsSynchronizedWithCurrentItem = True
                        .BringIntoView()
                        .UpdateLayout()
                        .ScrollIntoView(.SelectedItem)

                        If Me.TabSource.SelectedIndex <> TabNames.TabName_Photo Then
                            Me.TabSource.SelectedIndex = TabNames.TabName_Photo
                        End If

                        ' *** Get picture ***

                        Dim pictureSelectedItem = CType(.SelectedItem, Request.CurrentPicture)
                        If (pictureSelectedItem IsNot Nothing) Then
                            Me.imgImage.Visibility = Visibility.Visible
                            Me.imgImage.Source = New BitmapImage(New Uri(pictureSelectedItem.ListBoxPicture_URL_FullPath))
                            ' Activate tab "Start"
                            If Me.TabSource.SelectedIndex <> TabNames.TabName_Photo Then
                                Me.TabSource.SelectedIndex = TabNames.TabName_Photo
                            End If
                        Else
                            Me.imgImage.Visibility = Visibility.Hidden
                        End If
                    End With
                End If

                Clipboard.Clear()
            Else

                Clipboard.Clear()
            End If

        Catch ex As Exception
        Finally
            ' Replaces only the marker text, so a message written during the paste is kept.
            If (lblStatusbar_CurrentStatus.Content.ToString = "Plakken vanuit het klembord...") Then
                lblStatusbar_CurrentStatus.Content = "Plakken vanuit het klembord... gereed"
            End If
        End Try

    End Sub

    Private Sub Button_RibbonTab_Start_File_Print_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        PrintPictureFile()
    End Sub

#End Region

#Region "Private functions - Ribbon - Screendump"

    ''' <summary>
    ''' The checkbox state is the reference value that the dialog handlers read back when they
    ''' restore Topmost.
    ''' </summary>
    Private Sub Checkbox_RibbonTab_Start_PictureCenter_OnTop_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Try
            Me.Topmost = True
        Catch ex As Exception
        End Try

    End Sub

    Private Sub Checkbox_RibbonTab_Start_PictureCenter_OnTop_Unchecked(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Try
            Me.Topmost = False
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "Private functions - Ribbon - Snapshot"

    ''' <summary>
    ''' For a video file the pause keeps the MediaElement's current frame on screen and only mutes
    ''' and pauses it. For live TV the source must exist and be flagged visible. The frame is then
    ''' frozen by capturing a screenshot into imgPause.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_SnapShot_Pause_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Try
            If Me.m_bMediaElement_IsVisible Then
                ' Pause media playback
                Me.m_bMediaElement_IsPaused = True
                Me.VideoMediaElement.IsMuted = True
                Me.VideoMediaElement.Pause()
            ElseIf Not Me.liveTVServices_TV Is Nothing And Me.m_bHauppauge_IsVisible = True Then
                ' App is playing through Hauppauge card, so pause Hauppauge card

                ' Pause playback
                Me.m_bHauppauge_IsPaused = True
                ' The temporary name is taken before pausing. The screenshot is taken after Pause
                ' so it shows the frame the stream stopped on.
                Dim strPictureFileName = GetTempPictureName(".bmp")
                Me.liveTVServices_TV.Pause()
                Me.liveTVServices_TV.CaptureScreenshot(strPictureFileName)
                Me.liveTVServices_TV.SetMute(True)
                Dim bOk As Boolean = False
                Try
                    ' If the screenshot cannot be loaded, the overlay stays hidden while the
                    ' paused flag remains set. The live picture then stays as the capture source
                    ' shows it.
                    imgPause.Source = New BitmapImage(New Uri(strPictureFileName))
                    bOk = True
                Catch ex As Exception
                End Try

                If (bOk = True) Then
                    imgPause.Visibility = Visibility.Visible
                End If
            Else
                ' Do nothing
            End If
            ' SetEnabled runs for both branches and for the do-nothing case, so the button states
            ' follow the updated flags.
            SetEnabled()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Resuming a file restores the mute state from m_bIsMute and maps the 0–100 audio slider to
    ''' MediaElement's 0–1 volume. For example, a slider at 37.6 gives CInt 38 and a volume of 0.38.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_SnapShot_Play_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Try
            If Me.m_bMediaElement_IsVisible Then
                ' Continue playing of video file in mediaelement
                imgPause.Visibility = Visibility.Hidden
                Me.m_bMediaElement_IsPaused = False
                ' Set image quality settings
                Me.VideoMediaElement.IsMuted = Me.m_bIsMute
                Me.VideoMediaElement.Volume = CInt(Me.slider_RibbonTab_Start_Audio.Value) / 100
                Me.VideoMediaElement.Visibility = Visibility.Visible
                Me.VideoMediaElement.Play()
            ElseIf Not Me.liveTVServices_TV Is Nothing Then


                Me.m_bHauppauge_IsPaused = False

                Me.liveTVServices_TV.Play()
                Me.liveTVServices_TV.SetMute(Me.m_bIsMute)
                imgPause.Visibility = Visibility.Hidden
                Me.WindowsFormsHost_TV.Visibility = Visibility.Visible
                Me.pictureBox_TV.Visible = True
                Me.m_bHauppauge_IsVisible = True
            Else
                ' Do nothing
            End If

            SetEnabled()

        Catch ex As Exception
        End Try

    End Sub

    Private Sub Button_RibbonTab_Start_SnapShot_End_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' NaturalDuration.TimeSpan throws when the duration is not yet known, for example before
        ' media has opened. This handler has no Try, so that exception is not caught here.
        Dim tsNaturalDuration As TimeSpan = Me.VideoMediaElement.NaturalDuration.TimeSpan

        ' Jumps to the end without playing, so IsPlaying is cleared while the element stays
        ' visible.
        Me.VideoMediaElement.Position = tsNaturalDuration
        Me.m_bMediaElement_IsPlaying = False
        Me.m_bMediaElement_IsVisible = True
        Me.m_bMediaElement_IsPaused = False
        Me.VideoMediaElement.Visibility = Visibility.Visible
        SetEnabled()
        ShowPosition()

    End Sub

    ''' <summary>
    ''' Seeks 5 seconds ahead and resumes. For example, 12 s becomes 17 s, and ShowPosition then
    ''' moves the slider to 17 without triggering another seek.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_SnapShot_Step_Forward_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Me.VideoMediaElement.Position += System.TimeSpan.FromSeconds(5) ' Increment the time by 5 seconds
        Me.m_bMediaElement_IsPlaying = True
        Me.m_bMediaElement_IsVisible = True
        Me.m_bMediaElement_IsPaused = False
        imgPause.Visibility = Visibility.Hidden
        Me.VideoMediaElement.IsMuted = Me.m_bIsMute
        Me.VideoMediaElement.Visibility = Visibility.Visible
        Me.VideoMediaElement.Play()
        SetEnabled()
        ShowPosition()

    End Sub

    Private Sub Button_RibbonTab_Start_SnapShot_Step_Back_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ' This is the 5-second step back, mirroring the forward step. The slider follows through
        ' ShowPosition.
        Me.VideoMediaElement.Position -= System.TimeSpan.FromSeconds(5) ' Decrement the time by 5 seconds
        Me.m_bMediaElement_IsPlaying = True
        Me.m_bMediaElement_IsVisible = True
        Me.m_bMediaElement_IsPaused = False
        imgPause.Visibility = Visibility.Hidden
        Me.VideoMediaElement.IsMuted = Me.m_bIsMute
        Me.VideoMediaElement.Visibility = Visibility.Visible
        Me.VideoMediaElement.Play()
        SetEnabled()
        ShowPosition()

    End Sub

    ''' <summary>
    ''' Stop followed by Play restarts the element, and Position is set to zero again before the
    ''' final Play. Setting the slider to 0 here is not guarded by m_bNoRecurrency, so the slider
    ''' handler also seeks to 0 and sets IsPlaying.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_SnapShot_Beginning_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Me.VideoMediaElement.Stop()
        Me.VideoMediaElement.Play()
        Me.m_bMediaElement_IsPlaying = True
        Me.m_bMediaElement_IsVisible = True
        Me.m_bMediaElement_IsPaused = False
        Me.VideoMediaElement.Position = System.TimeSpan.FromSeconds(0)
        Me.VideoMediaElement.IsMuted = Me.m_bIsMute
        Me.VideoMediaElement.Visibility = Visibility.Visible
        Me.VideoMediaElement.Play()
        Me.slider_RibbonTab_Start_Position.Value = 0
        SetEnabled()

    End Sub

    ''' <summary>
    ''' Sets the slider from the current position while m_bNoRecurrency is raised. The slider
    ''' handler then only updates the text and does not write Position back, which would cause a
    ''' seek on every update.
    ''' </summary>
    Private Sub ShowPosition()

        Me.m_bNoRecurrency = True
        Me.slider_RibbonTab_Start_Position.Value = Me.VideoMediaElement.Position.TotalSeconds
        Me.m_bNoRecurrency = False

    End Sub

    Private Sub Slider_RibbonTab_Start_Position_ValueChanged(sender As System.Object, e As RoutedPropertyChangedEventArgs(Of System.Double))

        ' Only user changes reach here with the flag down. Each one seeks the media to the slider
        ' value in seconds and marks it as playing.
        If Not Me.m_bNoRecurrency Then
            Dim tsNewPosition As TimeSpan = TimeSpan.FromSeconds(Me.slider_RibbonTab_Start_Position.Value)

            Me.VideoMediaElement.Position = tsNewPosition
            Me.m_bMediaElement_IsPlaying = True
        End If

        ' The text is updated on every change, whether it came from code or from the user. The
        ' slider value is rounded by CInt, so 12.6 shows as 13, followed by the total seconds of
        ' the media's natural duration.
        Me.txt_RibbonTab_Start_SnapShot_Duration.Text = CInt(Me.slider_RibbonTab_Start_Position.Value).ToString + "/" + Me.VideoMediaElement.NaturalDuration.TimeSpan.TotalSeconds.ToString + " seconden"

    End Sub

#End Region

End Class
