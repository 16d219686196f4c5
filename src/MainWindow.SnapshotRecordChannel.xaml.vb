' Handles the main window's start-tab actions: snapshots, recording, channel switching, audio, the
' metadata box and drag and drop onto the picture list. Each action picks one of two video
' sources: VideoMediaElement when m_bMediaElement_IsVisible is set, otherwise the live TV service
' held in liveTVServices_TV. Snapshots are saved under paths from GetTempPictureName. A recording
' goes to a dated .ts path and is opened with ShowVideoFile after it stops, if the file exists.
' Shared fields such as m_bIsMute, m_strTempRecordingFile and m_bNoRecurrency carry state between
' the handlers. Most handlers catch and ignore exceptions and end by calling SetEnabled.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits Window

#Region "properties"

#End Region

    ''' <summary>
    ''' Takes a snapshot from whichever source is showing. A media element is rendered into a bitmap
    ''' and saved as BMP; live TV is captured by the service and added to currentPictures. When
    ''' neither source is active, both branches are skipped and only the outer Finally runs,
    ''' clearing the labels and restoring the cursor.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_SnapShot_SnapShot_Click(sender As Object, e As RoutedEventArgs)
        ' snapshot
        Try

            ' The media element is paused first, and m_bMediaElement_IsPaused is set, so the frame
            ' stays the same while it is rendered.
            If m_bMediaElement_IsVisible Then
                ' pauze
                VideoMediaElement.Pause()
                m_bMediaElement_IsPaused = True
                ' The inner Try only turns a failed capture into a status message. The Finally
                ' after it always resets the snapshot label and shows the video element again.
                Try
                    Try
                        labelSnapshot.Text = String.Empty
                        labelSnapshot.Text = "De snapshot wordt gemaakt..."
                        labelSnapshot.VerticalAlignment = VerticalAlignment.Top
                        ' The screen DPI is read from a GDI+ Graphics on the WinForms host's
                        ' window handle. The Graphics is disposed as soon as both values are read.
                        Dim graphics As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(WindowsFormsHost_TV.Handle)
                        Dim dpiX As Double = graphics.DpiX
                        Dim dpiY As Double = graphics.DpiY
                        graphics.Dispose()
                        ' WPF sizes are in 96-per-inch units, so this ratio turns them into device
                        ' pixels. For example, 144 dpi gives 1.5. The horizontal DPI is used for
                        ' both directions.
                        Dim pageScale As Double = dpiX / 96
                        Dim elementSize As System.Drawing.Size = GetElementPixelSize(VideoMediaElement)

                        ' With a scale of 1.5, an element of 640 by 360 gives a 960 by 540 bitmap.
                        ' CInt rounds any fraction.
                        Dim bitmapWidth As Integer = CInt(elementSize.Width * pageScale)
                        Dim bitmapHeight As Integer = CInt(elementSize.Height * pageScale)
                        Dim bitmapSource As Windows.Media.Imaging.RenderTargetBitmap = New System.Windows.Media.Imaging.RenderTargetBitmap(bitmapWidth, bitmapHeight, dpiX, dpiY, System.Windows.Media.PixelFormats.Pbgra32)

                        ' The current bounds are saved so the element can be arranged back to them
                        ' after the render.
                        Dim originalBounds As Rect = Media.VisualTreeHelper.GetDescendantBounds(VideoMediaElement)
                        Dim correctSize As Rect = New Rect(New Size(elementSize.Width, elementSize.Height))
                        ' Arranging the element at the origin with its own size makes the render
                        ' fill the bitmap from its top-left corner, rather than using the
                        ' element's offset in the window. The second Arrange puts the layout back.
                        VideoMediaElement.Arrange(correctSize)
                        bitmapSource.Render(VideoMediaElement)
                        VideoMediaElement.Arrange(originalBounds)

                        Dim strPath As String = GetTempPictureName(".bmp")
                        ' The Using block closes the BMP file before ShowPictureFile opens the
                        ' same path.
                        Using fileStream As IO.FileStream = New System.IO.FileStream(strPath, IO.FileMode.Create)
                            Dim encoder As System.Windows.Media.Imaging.BmpBitmapEncoder = New System.Windows.Media.Imaging.BmpBitmapEncoder()
                            encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bitmapSource))
                            encoder.Save(fileStream)
                        End Using

                        ShowPictureFile(strPath)
                        ForceResize()
                    Catch ex As Exception
                        ' Any failure in rendering, encoding or writing the file leaves only this
                        ' status text. No picture is shown.
                        lblStatusbar_CurrentStatus.Content = "De snapshot is niet gemaakt"
                    End Try
                Finally
                    labelSnapshot.Text = String.Empty
                    labelSnapshot.VerticalAlignment = VerticalAlignment.Center
                    VideoMediaElement.Visibility = Visibility.Visible
                End Try

                ' This SetEnabled runs before the outer Finally, which calls it again after the
                ' cursor is reset.
                SetEnabled()
            ElseIf liveTVServices_TV IsNot Nothing Then
                ' snapshot
                ' wait
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                ' The progress bar counts four steps, from 0 to 4. The calls to UpdateProgressBar
                ' below add one step at a time: capture started, file requested, load checked, and
                ' list shown.
                ProgressBar.Value = 0
                ProgressBar.Maximum = 4
                ProgressBar.Minimum = 0
                ProgressBar.Visibility = Visibility.Visible
                UpdateProgressBar(1)

                labelSnapshot.Text = String.Empty
                labelSnapshot.Text = "De snapshot wordt gemaakt..."
                lblStatusbar_WaitingReason.Content = "De snapshot wordt gemaakt..."
                ProgressBar.Visibility = Visibility.Visible
                lblStatusbar_WaitingReason.Visibility = Visibility.Visible
                ' DoEvents is called after each status change, before the next long step.
                DoEvents()
                UpdateProgressBar(ProgressBar.Value + 1)

                Dim strPath As String = GetTempPictureName(".bmp")

                ' The service writes its screenshot to the temporary .bmp path made just before.
                liveTVServices_TV.CaptureScreenshot(strPath)
                If strPath IsNot Nothing Then
                    Try
                        ' update screen
                        ' 1. video
                        Dim bImageLoaded As Boolean = False
                        ' The image is loaded into imgImage here mainly to test it. A file that
                        ' cannot be read as an image leaves bImageLoaded False, and the snapshot
                        ' is not listed.
                        Try
                            ' bImageLoaded only becomes true if the captured file can be loaded as an
                            ' image.
                            imgImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(strPath))
                            bImageLoaded = True
                        Catch ex As Exception
                            ' nvt
                        End Try

                        ' list the picture
                        Dim bSnapShotAdded As Boolean = False

                        If bImageLoaded Then
                            ' The new entry uses the file path both as the list picture and as the
                            ' source. Its small icon is a relative resource chosen by
                            ' m_strLargeImageSource. The entry is appended, so it becomes the last
                            ' item.
                            currentPictures.Add(New Request.CurrentPicture With {
                                .ListBoxPicture_URL_FullPath = strPath,
                                .Source_URL_FullPath = strPath,
                                .Type = "Foto",
                                .CurrentImage = New System.Windows.Media.Imaging.BitmapImage(New Uri("Images/picturemanager_" & m_strLargeImageSource & ".png", UriKind.Relative))
                                })
                            lblStatusbar_CurrentStatus.Content = "De snapshot wordt gemaakt... opslaan... gereed"
                            labelSnapshot.Text = "De snapshot wordt gemaakt... opslaan... gereed"
                            DoEvents()
                            bSnapShotAdded = True
                        Else
                            ' In the failure case the text reports that saving did not work. The
                            ' 200 ms sleep holds the UI thread while that text is shown.
                            lblStatusbar_CurrentStatus.Content = "De snapshot wordt gemaakt... opslaan... niet gelukt"
                            labelSnapshot.Text = "De snapshot wordt gemaakt... opslaan... niet gelukt"
                            DoEvents()
                            System.Threading.Thread.Sleep(200)
                        End If
                        ' The progress bar advances whether or not the picture was added.
                        UpdateProgressBar(ProgressBar.Value + 1)

                        ' The list is only updated when the picture was added.
                        If bSnapShotAdded Then
                            If currentPictures.Count > 0 Then
                                With listCurrentPictures
                                    labelSnapshot.Text = "De snapshot wordt gemaakt... opslaan... tonen..."
                                    DoEvents()

                                    ' ItemsSource is set again and the items are refreshed, so the
                                    ' list shows the newly appended entry.
                                    .ItemsSource = currentPictures
                                    .Items.Refresh()

                                    ' on top of the list
                                    .Visibility = Visibility.Visible
                                    ' The last item is selected because Add placed the new
                                    ' snapshot at the end of currentPictures.
                                    .SelectedItem = currentPictures(currentPictures.Count - 1)
                                    .IsSynchronizedWithCurrentItem = True

                                    .BringIntoView()
                                    .UpdateLayout()
                                    ' UpdateLayout runs before ScrollIntoView, so the list has
                                    ' measured its items when it scrolls to the selection.
                                    .ScrollIntoView(.SelectedItem)

                                    ' Switches to the photo tab, so the list and the image are the
                                    ' ones on screen.
                                    If TabSource.SelectedIndex <> TabNames.TabName_Photo Then TabSource.SelectedIndex = TabNames.TabName_Photo

                                    ' The selection is read back from the list. The image is then
                                    ' reloaded from the selected entry's path, not from strPath
                                    ' directly.
                                    Dim objSelectedItem As Request.CurrentPicture = .SelectedItem
                                    UpdateProgressBar(ProgressBar.Value + 1)

                                    If objSelectedItem IsNot Nothing Then
                                        imgImage.Visibility = Visibility.Visible
                                        imgImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(objSelectedItem.ListBoxPicture_URL_FullPath))
                                        If TabSource.SelectedIndex <> TabNames.TabName_Photo Then TabSource.SelectedIndex = TabNames.TabName_Photo
                                    Else
                                        ' With no selected item, the image is hidden and the label
                                        ' tells the user that showing the picture failed.
                                        imgImage.Visibility = Visibility.Hidden
                                        labelSnapshot.Text = "De snapshot wordt gemaakt... opslaan... tonen niet gelukt"
                                        System.Threading.Thread.Sleep(200)
                                    End If
                                End With
                            End If
                        End If

                    Catch ex As Exception
                        ' Any exception while loading, listing or showing the snapshot ends here
                        ' with only a status message.
                        lblStatusbar_CurrentStatus.Content = "De snapshot is niet gemaakt"
                    End Try
                Else
                    pictureBox_TV.Visible = True
                    lblStatusbar_CurrentStatus.Content = "De snapshot is niet gemaakt"
                End If
            End If
        Catch ex As Exception
            ' nvt
        Finally
            ' The cleanup runs on both snapshot paths and after any exception: labels and the
            ' progress bar are cleared, then the active source is shown again.
            labelSnapshot.Text = String.Empty
            ProgressBar.IsIndeterminate = False
            ProgressBar.Visibility = Visibility.Hidden
            lblStatusbar_WaitingReason.Visibility = Visibility.Hidden

            If m_bMediaElement_IsVisible Then
                With VideoMediaElement
                    ' Mute and volume are applied again from m_bIsMute and the slider. The
                    ' slider's 0–100 value becomes the element's 0–1 volume, so 75 gives 0.75.
                    .IsMuted = m_bIsMute
                    .Volume = CInt(slider_RibbonTab_Start_Audio.Value) / 100
                    .Visibility = Visibility.Visible
                End With
            ElseIf liveTVServices_TV IsNot Nothing Then
                ' For live TV, the picture box and the WinForms host are shown again. The window
                ' and the service are told to resize, so the video fills the host.
                pictureBox_TV.Visible = True
                ForceResize()
                liveTVServices_TV.WindowResized()
                WindowsFormsHost_TV.Visibility = Visibility.Visible
            End If

            Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            SetEnabled()
        End Try
    End Sub

    ''' <summary>
    ''' Opening a video file is left to OpenVideoFile.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_Record_OpenFile_Click(sender As Object, e As RoutedEventArgs)
        OpenVideoFile()
    End Sub

    ''' <summary>
    ''' Starts a live TV recording into the first unused dated .ts file in m_strLastVideoPath, or
    ''' into a temporary .ts file if no such name can be built. The Finally disables opening files
    ''' and the video menu while a recording runs.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_Record_Record_Start_Click(sender As Object, e As RoutedEventArgs)
        ' start recording
        Try
            If liveTVServices_TV IsNot Nothing Then
                Dim strVideoPath As String = String.Empty
                Try
                    ' Format pads month and day to two digits (3 becomes "03"), so names sort by
                    ' date; the path is m_strLastVideoPath plus "\MeldaVik_Video_", the year,
                    ' month and day, then a counter and ".ts".
                    Dim strShortName As String = m_strLastVideoPath & "\MeldaVik_Video_" & Year(Now()).ToString & "_" & Format(Month(Now), "00") & "_" & Format(Day(Now), "00") & "_"
                    ' The counter starts at 1 for each day. If _1.ts already exists, the loop
                    ' tries _2.ts, and so on.
                    Dim iCounter As Integer = 0
                    Dim strShortNameCounted As String
                    Do
                        iCounter += 1
                        ' Str puts a leading space before positive numbers, so Trim removes it:
                        ' Str(3) gives " 3", which becomes "3".
                        strShortNameCounted = strShortName & Trim(Str(iCounter)) & ".ts"
                    Loop Until Dir(strShortNameCounted) = ""
                    strVideoPath = strShortNameCounted
                Catch ex As Exception
                    ' niets aan de hand
                    ' anders strVideoPath = TempPictureName uitvoeren
                    strVideoPath = String.Empty
                End Try
                ' An exception while building the name leaves the path empty. In that case, and
                ' only then, a temporary .ts name is used instead.
                If strVideoPath.Trim = String.Empty Then
                    strVideoPath = GetTempPictureName(".ts")
                End If

                ' StartRecording returns whether the recording began. The path and the recording
                ' flag are stored only on success, so stopping knows which file to open.
                If liveTVServices_TV.StartRecording(strVideoPath) Then
                    label_RibbonTab_Start_Record_Recording.Visibility = Visibility.Visible
                    m_strTempRecordingFile = strVideoPath
                    m_bHauppauge_IsRecording = True
                End If

                SetEnabled()
            End If
        Catch ex As Exception
            ' nvt
        Finally
            ' The Finally runs even after an exception. Opening a file and the video menu stay
            ' disabled for as long as the recording flag is set.
            button_RibbonTab_Start_Record_OpenFile.IsEnabled = Not m_bHauppauge_IsRecording
            RibbonApplicationMenuMenuItem_Video.IsEnabled = Not m_bHauppauge_IsRecording
        End Try
    End Sub

    ''' <summary>
    ''' Stops the recording and clears the recording label and flag even when there is no live TV
    ''' service. The recorded file is then opened if it exists.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_Record_Record_Stop_Click(sender As Object, e As RoutedEventArgs)
        ' stop recording
        Try
            If liveTVServices_TV IsNot Nothing Then
                liveTVServices_TV.StopRecording()
            End If

            label_RibbonTab_Start_Record_Recording.Visibility = Visibility.Hidden
            m_bHauppauge_IsRecording = False

            Try
                ' ShowVideoFile is called only when a path was stored and Dir finds the file, so a
                ' recording that never started opens nothing.
                If m_strTempRecordingFile.Trim <> "" Then
                    If Dir(m_strTempRecordingFile) <> "" Then
                        ShowVideoFile(m_strTempRecordingFile)
                    End If
                End If
            Catch ex As Exception
                ' nvt
            End Try

            SetEnabled()
        Catch ex As Exception
            ' nvt
        Finally
            ' The stored path is cleared in the Finally, so a later stop cannot reopen the same
            ' recording.
            m_strTempRecordingFile = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' Moves the channel selection back by one, wrapping around to the last channel.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_VideoSource_Channel_Down_Click(sender As Object, e As RoutedEventArgs)
        ' channel down
        Try
            If combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex > -1 Then
                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                Dim selectedIndex As Integer = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex - 1

                ' The index wraps from the first channel to the last. With five channels, index 0
                ' becomes 4.
                If selectedIndex < 0 Then
                    ' last item
                    selectedIndex = channels.Count - 1
                End If

                ' With live TV running, the combo box moves only if the tuner switched.
                ' m_bNoRecurrency makes the SelectionChanged handler return at once, so the tuner
                ' is not switched a second time.
                If liveTVServices_TV IsNot Nothing Then
                    ' use hauppauege to switch
                    If liveTVServices_TV.SwitchToChannel(channels(selectedIndex)) Then
                        m_bNoRecurrency = True
                        combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex = selectedIndex
                        m_bNoRecurrency = False
                    End If
                Else
                    ' Without a live TV service, only the selection changes. The SelectionChanged
                    ' handler then runs with m_bNoRecurrency False.
                    combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex = selectedIndex
                End If
            End If
        Catch ex As Exception
            ' geen foutmelding
        Finally
            SetEnabled()
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' Moves the channel selection forward by one and wraps around to the first channel. Otherwise
    ''' it works like the channel-down handler.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_VideoSource_Channel_Up_Click(sender As Object, e As RoutedEventArgs)
        ' channel up
        Try
            If combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex > -1 Then

                Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                Dim selectedIndex As Integer = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex + 1

                ' With five channels, index 4 plus one is 5, which wraps to 0.
                If selectedIndex >= channels.Count Then
                    selectedIndex = 0
                End If

                If liveTVServices_TV IsNot Nothing Then
                    ' use hauppauege to switch
                    If liveTVServices_TV.SwitchToChannel(channels(selectedIndex)) Then
                        m_bNoRecurrency = True
                        combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex = selectedIndex
                        m_bNoRecurrency = False
                    End If
                Else
                    combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex = selectedIndex
                End If
            End If
        Catch ex As Exception
            ' geen fout
        Finally
            SetEnabled()
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' Shows a message box describing the current source. For a playing media element this is its
    ''' actual size in whole units; for live TV it is the service's GetMetaData text. With neither
    ''' source, it shows a note that no metadata is available.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_VideoSource_Resolution_Click(sender As Object, e As RoutedEventArgs)
        Try
            If m_bMediaElement_IsPlaying Then
                Dim stbFullText As New System.Text.StringBuilder("Afspelen van een videobestand: " & Environment.NewLine & Environment.NewLine & _
                            "Deze 'metadata' beschrijven het huidige beeld en geluid:" & Environment.NewLine & Environment.NewLine)
                With VideoMediaElement
                    stbFullText.Append("Breedte " & CInt(.ActualWidth).ToString & ", hoogte " & CInt(.ActualHeight).ToString)
                End With
                MessageBox.Show(Me, stbFullText.ToString, Application.Current.Resources("applicationTitle"), _
                            MessageBoxButton.OK, _
                            MessageBoxImage.Information, _
                            MessageBoxResult.OK)
            ElseIf liveTVServices_TV IsNot Nothing Then
                Dim stbFullText As New System.Text.StringBuilder("Videobron:" & Environment.NewLine & Environment.NewLine & _
                            "Deze 'metadata' beschrijven het huidige beeld en geluid:" & Environment.NewLine & Environment.NewLine)
                stbFullText.Append(liveTVServices_TV.GetMetaData)
                MessageBox.Show(Me, stbFullText.ToString, Application.Current.Resources("applicationTitle"), _
                            MessageBoxButton.OK, _
                            MessageBoxImage.Information, _
                            MessageBoxResult.OK)
            Else
                Dim stbFullText As New System.Text.StringBuilder("Deze 'metadata' beschrijven het huidige beeld en geluid, " & _
                            "maar zijn niet beschikbaar zonder bron zoals video of tv.")
                MessageBox.Show(Me, stbFullText.ToString, Application.Current.Resources("applicationTitle"), _
                            MessageBoxButton.OK, _
                            MessageBoxImage.Information, _
                            MessageBoxResult.OK)
            End If
        Catch ex As Exception
            ' geen foutmelding
        End Try
    End Sub

    ''' <summary>
    ''' Switches the display to live TV on the selected channel, pausing and hiding any playing
    ''' media element first. It starts the service if none exists. If switching fails, the service
    ''' is stopped and started once more. On success, the TV state flags are set; on failure, the
    ''' status bar is updated and ChannelChanged is called.
    ''' </summary>
    Private Sub Button_RibbonTab_Start_VideoSource_Watch_Click(sender As Object, e As RoutedEventArgs)
        ' tv-tuner
        Try
            SetDisabled()
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
            ' The selected index is stored in channelIndex. channelIndex_Last is updated only
            ' after a successful switch.
            channelIndex = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex
            Dim channel As TVServices.Core.Channel = channels(channelIndex)

            If m_bMediaElement_IsPlaying Then
                ' pauze
                VideoMediaElement.Pause()
                m_bMediaElement_IsPaused = True
                ' The media element is muted as well as paused, so its sound does not mix with the
                ' TV sound.
                VideoMediaElement.IsMuted = True
                VideoMediaElement.Visibility = Visibility.Hidden
                m_bMediaElement_IsVisible = False
            ElseIf liveTVServices_TV IsNot Nothing Then
                WindowsFormsHost_TV.Visibility = Visibility.Visible
                m_bMediaElement_IsVisible = False
            End If

            If liveTVServices_TV Is Nothing Then
                ' StartLiveTV receives the picture box handle, so the service draws into the
                ' WinForms picture box.
                liveTVServices_TV = serviceFactory.StartLiveTV(pictureBox_TV.Handle, channel)
            End If

            ' A Nothing result means the service could not start. The status bar names the channel
            ' being looked for and ChannelChanged is called.
            If liveTVServices_TV Is Nothing Then
                If channel IsNot Nothing Then
                    lblStatusbar_LogIn_Status.Content = "Hauppauge: zoeken naar " & channel.PreferredName
                Else
                    lblStatusbar_LogIn_Status.Content = "Hauppauge: zoeken - " & combobox_RibbonTab_Start_VideoSource_Channels.Text
                End If
                ChannelChanged()
            ElseIf m_bHauppauge_IsPaused Then
                ' nog op pauze staan
                labelSnapshot.Text = String.Empty
                ' While the TV is paused, all video surfaces are hidden and only imgPause is
                ' shown.
                VideoMediaElement.Visibility = Visibility.Hidden
                m_bMediaElement_IsVisible = False
                WindowsFormsHost_TV.Visibility = Visibility.Hidden
                pictureBox_TV.Visible = False
                imgPause.Visibility = Visibility.Hidden
                imgPause.Visibility = Visibility.Visible
            Else
                ' SwitchToChannel returns False when the running service cannot switch.
                If liveTVServices_TV.SwitchToChannel(channels(channelIndex)) Then
                    ' oké

                    ' beelid
                    WindowsFormsHost_TV.Visibility = Visibility.Visible
                    pictureBox_TV.Visible = True

                    ' The current mute setting is applied to the TV, so it matches the mute check
                    ' box.
                    liveTVServices_TV.SetMute(m_bIsMute)

                    channelIndex_Last = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex
                    m_bHauppauge_IsVisible = True
                    m_bMediaElement_IsVisible = False
                    m_bHauppauge_IsPlaying = True
                    m_bHauppauge_IsPaused = False
                Else
                    ' geen verbinding, opnieuw opstarten?
                    liveTVServices_TV.Stop()
                    liveTVServices_TV = Nothing
                    liveTVServices_TV = serviceFactory.StartLiveTV(pictureBox_TV.Handle, channel)

                    If liveTVServices_TV Is Nothing Then
                        ' mislukt
                        If channel IsNot Nothing Then
                            lblStatusbar_LogIn_Status.Content = "Hauppauge: zoeken naar " & channel.PreferredName
                        Else
                            lblStatusbar_LogIn_Status.Content = "Hauppauge: zoeken - " & combobox_RibbonTab_Start_VideoSource_Channels.Text
                        End If
                        ChannelChanged()
                    Else
                        ' oké

                        ' beelid
                        WindowsFormsHost_TV.Visibility = Visibility.Visible
                        pictureBox_TV.Visible = True

                        liveTVServices_TV.SetMute(m_bIsMute)

                        channelIndex_Last = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex
                        m_bHauppauge_IsVisible = True
                        m_bMediaElement_IsVisible = False
                        m_bHauppauge_IsPlaying = True
                        m_bHauppauge_IsPaused = False
                    End If
                End If
            End If
        Catch ex As Exception
            ' nvt
        Finally
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            SetEnabled()
            SetAudioEnabled()
        End Try
    End Sub

    ''' <summary>
    ''' Switches the tuner to the newly selected channel when a live TV service exists. It is
    ''' skipped while m_bNoRecurrency is set.
    ''' </summary>
    Private Sub ComboBox_RibbonTab_Start_VideoSource_Channels_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Channel -1/+1 have already switched the tuner before they move the selection.
        If m_bNoRecurrency Then Exit Sub
        Try
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
            Dim selectedIndex As Integer = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex

            If liveTVServices_TV IsNot Nothing Then
                ' use hauppauege to switch
                If liveTVServices_TV.SwitchToChannel(channels(selectedIndex)) Then
                    combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex = selectedIndex
                End If
            Else
                combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex = selectedIndex
            End If
        Catch ex As Exception
            ' nvt
        Finally
            SetEnabled()
            Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' The flag alone records the choice. SetAudioEnabled applies the mute state.
    ''' </summary>
    Private Sub CheckBox_RibbonTab_Start_Audio_Mute_Checked(sender As Object, e As RoutedEventArgs)
        Try
            m_bIsMute = True
            SetAudioEnabled()
        Catch ex As Exception
            ' nvt
        End Try
    End Sub

    Private Sub CheckBox_RibbonTab_Start_Audio_Mute_Unchecked(sender As Object, e As RoutedEventArgs)
        Try
            m_bIsMute = False
            SetAudioEnabled()
        Catch ex As Exception
            ' nvt
        End Try
    End Sub

    ''' <summary>
    ''' Sends the slider value to the active source. The media element gets value divided by 100, so
    ''' 40 becomes 0.4. The TV service gets the whole number, 40, along with the mute flag.
    ''' </summary>
    Private Sub Slider_RibbonTab_Start_Audio_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
        Try
            If m_bMediaElement_IsVisible Then
                With VideoMediaElement
                    .IsMuted = m_bIsMute
                    .Volume = CInt(slider_RibbonTab_Start_Audio.Value) / 100
                End With
            ElseIf liveTVServices_TV IsNot Nothing Then
                liveTVServices_TV.SetMute(m_bIsMute)
                liveTVServices_TV.SetVolume(CInt(slider_RibbonTab_Start_Audio.Value))
            End If
        Catch ex As Exception
            ' nvt
        End Try
    End Sub

    ''' <summary>
    ''' While m_bIsDragging is set, drops are refused. Otherwise file lists and bitmaps are accepted
    ''' as copies, and the status bar says a picture file is being copied.
    ''' </summary>
    Private Sub ListPictures_DragEnter(sender As Object, e As DragEventArgs)
        If m_bIsDragging Then
            e.Effects = DragDropEffects.None
            lblStatusbar_CurrentStatus.Content = "Gereed"
        Else
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effects = DragDropEffects.Copy
                lblStatusbar_CurrentStatus.Content = "Kopiëren fotobestand..."
            ElseIf e.Data.GetDataPresent(DataFormats.Bitmap) Then
                e.Effects = DragDropEffects.Copy
                lblStatusbar_CurrentStatus.Content = "Kopiëren fotobestand..."
            Else
                e.Effects = DragDropEffects.None
                lblStatusbar_CurrentStatus.Content = "Gereed"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Leaving the list resets the effect and the status text to ready.
    ''' </summary>
    Private Sub ListPictures_DragLeave(sender As Object, e As DragEventArgs)
        e.Effects = DragDropEffects.None
        lblStatusbar_CurrentStatus.Content = "Gereed"
    End Sub

    ''' <summary>
    ''' Applies the same accept rules as DragEnter on every move, but without changing the status
    ''' text.
    ''' </summary>
    Private Sub ListPictures_DragOver(sender As Object, e As DragEventArgs)
        If m_bIsDragging Then
            e.Effects = DragDropEffects.None
        Else
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effects = DragDropEffects.Copy
            ElseIf e.Data.GetDataPresent(DataFormats.Bitmap) Then
                e.Effects = DragDropEffects.Copy
            Else
                e.Effects = DragDropEffects.None
            End If
        End If
    End Sub

End Class
