' Sets the ribbon, menu and tab icons to sizes that fit the monitor's DPI scale, and switches the
' window between the photo view and the TV/video view when the source tab changes.
' SetToolBarButtonsSize chooses four size suffixes once and stores them in the m_str*ImageSource
' fields, and every icon path is then built from those fields. TabSelectionChanged reads the media
' and live TV flags to decide which surface to show, and what to pause or mute. MediaOpened and
' MediaEnded keep m_bMediaElement_IsPlaying up to date for that logic. UpdateProgressBar sends
' progress values to the UI thread, and splitter resizes are passed on to liveTVServices_TV.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Interop
Imports System.IO.IsolatedStorage
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Threading
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Reads the DPI scale from the window's presentation source, so the window must already be
    ''' connected to one; otherwise FromVisual returns Nothing, the empty Catch swallows the error
    ''' and no icon is changed.
    ''' </summary>
    Private Sub SetToolBarButtonsSize()
        Try
            Dim presentationSource As PresentationSource = PresentationSource.FromVisual(Me)
            ' M11 is the horizontal device scale: 1.0 at 100 %, 1.5 at 150 % and 2.0 at 200 %.
            ' Only M11 is used to pick the sizes.
            Dim matrixTransform As Matrix = presentationSource.CompositionTarget.TransformToDevice
            Dim dpiTransform As New ScaleTransform(1 / matrixTransform.M11, 1 / matrixTransform.M22)

            ' The thresholds round down. At 125 % (M11 = 1.25) the Else set applies, so small
            ' icons are 16 and large icons are 32. At 175 % (1.75) the 150 % set applies, with
            ' small 32 and large 48.
            If matrixTransform.M11 >= 2 Then
                ' 200 %
                m_strExtraSmallImageSource = "32"
                ' The four fields hold pixel-size suffixes that are joined into file names. For
                ' example, the large printer icon at 200 % loads "Images/printer_64.png".
                m_strSmallImageSource = "48"
                m_strLargeImageSource = "64"
                m_strExtraLargeImageSource = "64"
            ElseIf matrixTransform.M11 >= 1.5 Then
                ' 150 %
                m_strExtraSmallImageSource = "16"
                m_strSmallImageSource = "32"
                m_strLargeImageSource = "48"
                m_strExtraLargeImageSource = "64"
            Else
                ' 100 %
                m_strExtraSmallImageSource = "16"
                m_strSmallImageSource = "16"
                m_strLargeImageSource = "32"
                m_strExtraLargeImageSource = "48"
            End If

            ' Every assignment below sits in one Try, so the first one that throws skips all later
            ' icons and SetAudioEnabled.
            RibbonApplicationMenu_About.SmallImageSource = New BitmapImage(New Uri("Images/document_information_" & m_strSmallImageSource & ".png", UriKind.Relative))
            RibbonApplicationMenu_Close.SmallImageSource = New BitmapImage(New Uri("Images/windows_close_" & m_strSmallImageSource & ".png", UriKind.Relative))
            ' Menu items with a single ImageSource get the large size, while the top-level
            ' application menu entries above use the small size.
            RibbonApplicationMenuMenuItem_Open.ImageSource = New BitmapImage(New Uri("Images/folder_out_" & m_strLargeImageSource & ".png", UriKind.Relative))
            RibbonApplicationMenuMenuItem_Video.ImageSource = New BitmapImage(New Uri("Images/folder3_movie_" & m_strLargeImageSource & ".png", UriKind.Relative))
            ribbonApplicationMenuMenuItem_Settings_Channels.ImageSource = New BitmapImage(New Uri("Images/antenna_" & m_strLargeImageSource & ".png", UriKind.Relative))
            RibbonApplicationMenuMenuItem_Help_PDF.ImageSource = New BitmapImage(New Uri("Images/pdf_" & m_strLargeImageSource & ".png", UriKind.Relative))
            RibbonApplicationMenuMenuItem_Print.ImageSource = New BitmapImage(New Uri("Images/printer_" & m_strLargeImageSource & ".png", UriKind.Relative))
            ribbonApplicationMenuMenuItem_Settings_Video_Picture.ImageSource = New BitmapImage(New Uri("Images/video_camera_" & m_strLargeImageSource & ".png", UriKind.Relative))
            ribbonApplicationMenuMenuItem_Settings_Video_Status.ImageSource = New BitmapImage(New Uri("Images/tv_" & m_strLargeImageSource & ".png", UriKind.Relative))

            ' The help button's tooltip uses the extra-small size for both its header image and
            ' its footer image, so the tooltip stays compact next to the small button icon.
            With cmdHelp
                .SmallImageSource = New BitmapImage(New Uri("Images/question_and_answer_" & m_strSmallImageSource & ".png", UriKind.Relative))
                .ToolTipTitle = "MeldaVik Beeldcentrale Help"
                Dim strDescription As String = "Help informatie weergeven voor het werken met de MeldaVik Beeldcentrale."
                ' The description is two sentences joined by Environment.NewLine, so the tooltip
                ' shows them on separate lines.
                strDescription &= Environment.NewLine
                strDescription &= "Het direct doorschakelen naar de juiste pagina wordt niet door Microsoft ondersteund. Kies daarom In de introductiepagina van MeldaVik Help de link MeldaVik Beeldcentrale."
                .ToolTipDescription = strDescription
                .ToolTipImageSource = New BitmapImage(New Uri("Images/question_and_answer_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
                .ToolTipFooterImageSource = New BitmapImage(New Uri("Images/pdf_" & m_strExtraSmallImageSource & ".png", UriKind.Relative))
                .ToolTipFooterTitle = "Zie ook de PDF(via het uitklapbare menu linksboven) 'Document over MeldaVik Beeldcentrale'"
            End With

            ' The expand button is given the large-size file through its SmallImageSource, so at
            ' 100 % it loads the 32-pixel file.
            cmdExpand.SmallImageSource = New BitmapImage(New Uri("Images/maximize_" & m_strLargeImageSource & ".png", UriKind.Relative))

            RibbonTab_Start_File.SmallImageSource = New BitmapImage(New Uri("Images/clapperboard_on_" & m_strSmallImageSource & ".png", UriKind.Relative))
            RibbonTab_Start_File.LargeImageSource = New BitmapImage(New Uri("Images/clapperboard_on_" & m_strLargeImageSource & ".png", UriKind.Relative))

            button_RibbonTab_Start_File_Open.SmallImageSource = New BitmapImage(New Uri("Images/folder_out_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_File_Open.LargeImageSource = New BitmapImage(New Uri("Images/folder_out_" & m_strLargeImageSource & ".png", UriKind.Relative))

            button_RibbonTab_Start_File_Print.SmallImageSource = New BitmapImage(New Uri("Images/printer_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_File_Print.LargeImageSource = New BitmapImage(New Uri("Images/printer_" & m_strLargeImageSource & ".png", UriKind.Relative))

            button_RibbonTab_Start_File_Copy.SmallImageSource = New BitmapImage(New Uri("Images/copy_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_File_Copy.LargeImageSource = New BitmapImage(New Uri("Images/copy_" & m_strLargeImageSource & ".png", UriKind.Relative))

            button_RibbonTab_Start_File_Paste.SmallImageSource = New BitmapImage(New Uri("Images/clipboard_paste_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_File_Paste.LargeImageSource = New BitmapImage(New Uri("Images/clipboard_paste_" & m_strLargeImageSource & ".png", UriKind.Relative))


            button_RibbonTab_Start_File_Delete.SmallImageSource = New BitmapImage(New Uri("Images/delete_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_File_Delete.LargeImageSource = New BitmapImage(New Uri("Images/delete_" & m_strLargeImageSource & ".png", UriKind.Relative))

            RibbonTab_Start_PictureCenter.SmallImageSource = New BitmapImage(New Uri("Images/picturemanager_" & m_strSmallImageSource & ".png", UriKind.Relative))
            RibbonTab_Start_PictureCenter.LargeImageSource = New BitmapImage(New Uri("Images/picturemanager_" & m_strLargeImageSource & ".png", UriKind.Relative))
            ' The image above the picture center group shows the same large icon as the group
            ' itself.
            image_RibbonTab_Start_PictureCenter_OnTop.Source = New BitmapImage(New Uri("Images/picturemanager_" & m_strLargeImageSource & ".png", UriKind.Relative))

            RibbonTab_Start_SnapShot.SmallImageSource = New BitmapImage(New Uri("Images/shutter_" & m_strSmallImageSource & ".png", UriKind.Relative))
            RibbonTab_Start_SnapShot.LargeImageSource = New BitmapImage(New Uri("Images/shutter_" & m_strLargeImageSource & ".png", UriKind.Relative))

            button_RibbonTab_Start_SnapShot_SnapShot.SmallImageSource = New BitmapImage(New Uri("Images/shutter_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_SnapShot_SnapShot.LargeImageSource = New BitmapImage(New Uri("Images/shutter_" & m_strLargeImageSource & ".png", UriKind.Relative))


            button_RibbonTab_Start_SnapShot_Pause.SmallImageSource = New BitmapImage(New Uri("Images/media_pause_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_SnapShot_Pause.LargeImageSource = New BitmapImage(New Uri("Images/media_pause_" & m_strLargeImageSource & ".png", UriKind.Relative))

            button_RibbonTab_Start_SnapShot_Play.SmallImageSource = New BitmapImage(New Uri("Images/media_play_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_SnapShot_Play.LargeImageSource = New BitmapImage(New Uri("Images/media_play_" & m_strLargeImageSource & ".png", UriKind.Relative))

            ' The four navigation buttons set only SmallImageSource, so they have no large image
            ' at any scale.
            button_RibbonTab_Start_SnapShot_Beginning.SmallImageSource = New BitmapImage(New Uri("Images/media_beginning_" & m_strSmallImageSource & ".png", UriKind.Relative))

            button_RibbonTab_Start_SnapShot_Step_Back.SmallImageSource = New BitmapImage(New Uri("Images/media_step_back_" & m_strSmallImageSource & ".png", UriKind.Relative))

            button_RibbonTab_Start_SnapShot_Step_Forward.SmallImageSource = New BitmapImage(New Uri("Images/media_step_forward_" & m_strSmallImageSource & ".png", UriKind.Relative))

            button_RibbonTab_Start_SnapShot_End.SmallImageSource = New BitmapImage(New Uri("Images/media_end_" & m_strSmallImageSource & ".png", UriKind.Relative))

            RibbonTab_Start_Record.SmallImageSource = New BitmapImage(New Uri("Images/clapperboard_on_" & m_strSmallImageSource & ".png", UriKind.Relative))
            RibbonTab_Start_Record.LargeImageSource = New BitmapImage(New Uri("Images/clapperboard_on_" & m_strLargeImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_Record_Record_Start.SmallImageSource = New BitmapImage(New Uri("Images/clapperboard_on_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_Record_Record_Stop.SmallImageSource = New BitmapImage(New Uri("Images/clapperboard_closed_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_Record_OpenFile.SmallImageSource = New BitmapImage(New Uri("Images/folder3_movie_" & m_strSmallImageSource & ".png", UriKind.Relative))

            RibbonTab_Start_VideoSource.SmallImageSource = New BitmapImage(New Uri("Images/video_camera_" & m_strSmallImageSource & ".png", UriKind.Relative))
            RibbonTab_Start_VideoSource.LargeImageSource = New BitmapImage(New Uri("Images/video_camera_" & m_strLargeImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_VideoSource_Channel_Down.SmallImageSource = New BitmapImage(New Uri("Images/navigate_down_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_VideoSource_Channel_Up.SmallImageSource = New BitmapImage(New Uri("Images/navigate_up_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_VideoSource_Watch.SmallImageSource = New BitmapImage(New Uri("Images/video_camera_" & m_strSmallImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_VideoSource_Watch.LargeImageSource = New BitmapImage(New Uri("Images/video_camera_" & m_strLargeImageSource & ".png", UriKind.Relative))
            button_RibbonTab_Start_VideoSource_Resolution.SmallImageSource = New BitmapImage(New Uri("Images/tv_" & m_strSmallImageSource & ".png", UriKind.Relative))

            RibbonTab_Start_Audio.SmallImageSource = New BitmapImage(New Uri("Images/loudspeaker_on_" & m_strSmallImageSource & ".png", UriKind.Relative))
            RibbonTab_Start_Audio.LargeImageSource = New BitmapImage(New Uri("Images/loudspeaker_on_" & m_strLargeImageSource & ".png", UriKind.Relative))
            image_RibbonTab_Start_Audio.Source = New BitmapImage(New Uri("Images/loudspeaker_on_" & m_strLargeImageSource & ".png", UriKind.Relative))

            ' The tab header images use the large size, so they follow the same DPI rules as the
            ' ribbon.
            Tab_Photo_Image.Source = New BitmapImage(New Uri("Images/picturemanager_" & m_strLargeImageSource & ".png", UriKind.Relative))
            Tab_TV_Image.Source = New BitmapImage(New Uri("Images/video_camera_" & m_strLargeImageSource & ".png", UriKind.Relative))

            ' Runs last so it sees the icons already set; it is skipped if any assignment above
            ' throws.
            SetAudioEnabled()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Shows the surface that belongs to the selected tab and hides the others. Flag order matters
    ''' here: the first matching branch decides what becomes visible again.
    ''' </summary>
    Private Sub TabSelectionChanged()
        Try
            ' Resets the status bar text to the ready message on every tab switch.
            lblStatusbar_CurrentStatus.Content = "Gereed"
            Select Case TabSource.SelectedIndex
                ' The photo tab hides every video surface and all four video ribbon groups.
                Case TabNames.TabName_Photo
                    ' Image
                    imgPause.Visibility = Visibility.Hidden

                    imgImage.Visibility = Visibility.Visible

                    ' Only media that is actually playing is paused. It is marked paused so that
                    ' the TV tab later shows it again instead of restarting it.
                    If m_bMediaElement_IsPlaying = True Then
                        VideoMediaElement.Pause()
                        VideoMediaElement.IsMuted = True
                        m_bMediaElement_IsPaused = True
                    End If

                    ' Live TV is only muted, not stopped, so it keeps running behind the hidden
                    ' host.
                    If liveTVServices_TV IsNot Nothing Then
                        liveTVServices_TV.SetMute(True)
                    End If

                    WindowsFormsHost_TV.Visibility = Visibility.Hidden

                    VideoMediaElement.Visibility = Visibility.Hidden

                    imgPause.Visibility = Visibility.Hidden

                    RibbonTab_Start_SnapShot.Visibility = Visibility.Hidden
                    RibbonTab_Start_Record.Visibility = Visibility.Hidden
                    RibbonTab_Start_VideoSource.Visibility = Visibility.Hidden
                    RibbonTab_Start_Audio.Visibility = Visibility.Hidden


                ' All video surfaces are hidden first, and then at most one is shown again by the
                ' branches below.
                Case TabNames.TabName_TV
                    ' TV

                    imgImage.Visibility = Visibility.Hidden

                    WindowsFormsHost_TV.Visibility = Visibility.Hidden

                    VideoMediaElement.Visibility = Visibility.Hidden
                    imgPause.Visibility = Visibility.Hidden

                    ' A visible media element takes priority over live TV. If it is not paused,
                    ' the Play click handler is called with Nothing arguments to resume it, so
                    ' that handler must accept a Nothing sender and Nothing event args.
                    If m_bMediaElement_IsVisible = True Then
                        If m_bMediaElement_IsPaused = False Then
                            Button_RibbonTab_Start_SnapShot_Play_Click(Nothing, Nothing)
                        Else
                            VideoMediaElement.Visibility = Visibility.Visible
                        End If
                    ElseIf liveTVServices_TV IsNot Nothing And m_bHauppauge_IsVisible = True Then
                        If m_bHauppauge_IsPaused = False Then
                            Button_RibbonTab_Start_SnapShot_Play_Click(Nothing, Nothing)
                            WindowsFormsHost_TV.Visibility = Visibility.Visible
                            pictureBox_TV.Visible = True
                            ' Restores the user's mute choice from m_bIsMute instead of always
                            ' unmuting.
                            liveTVServices_TV.SetMute(m_bIsMute)

                        Else
                            ' Paused live TV shows the pause image and stays muted.
                            imgPause.Visibility = Visibility.Visible
                            liveTVServices_TV.SetMute(True)
                        End If
                    ElseIf m_bHauppauge_IsPaused = True Then
                        imgPause.Visibility = Visibility.Visible
                        If liveTVServices_TV IsNot Nothing Then liveTVServices_TV.SetMute(True)
                    ElseIf m_bMediaElement_IsPlaying Then
                        If m_bMediaElement_IsPaused = False Then
                            Button_RibbonTab_Start_SnapShot_Play_Click(Nothing, Nothing)
                        Else
                            VideoMediaElement.Visibility = Visibility.Visible
                        End If

                        m_bMediaElement_IsVisible = True
                    End If

                    ' The video ribbon groups are shown on the TV tab whichever branch ran, even
                    ' if no surface was made visible.
                    RibbonTab_Start_SnapShot.Visibility = Visibility.Visible
                    RibbonTab_Start_Record.Visibility = Visibility.Visible
                    RibbonTab_Start_VideoSource.Visibility = Visibility.Visible
                    RibbonTab_Start_Audio.Visibility = Visibility.Visible

            End Select

            ' If both surfaces are flagged visible, the media element flag is cleared so the live
            ' TV branch wins on the next switch. ForceResize then refreshes the layout.
            If m_bMediaElement_IsVisible = True And m_bHauppauge_IsVisible = True Then
                m_bMediaElement_IsVisible = False

                ForceResize()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Ignores selection changes while m_bIsLoading is set, so setting the initial tab does not
    ''' pause, resume or mute any media.
    ''' </summary>
    Private Sub TabSource_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If m_bIsLoading Then
        Else
            TabSelectionChanged()
        End If
    End Sub

    ''' <summary>
    ''' Can be called from any thread, because the value is written through the window's Dispatcher.
    ''' </summary>
    Friend Sub UpdateProgressBar(value As Double)
        Try
            ' Values above Maximum wrap to Minimum. With a range of 0 to 100, a value of 101 shows
            ' as 0. Values below Minimum are passed on unchanged.
            If value > ProgressBar.Maximum Then
                value = ProgressBar.Minimum
            End If

            ' The delegate wraps DependencyObject.SetValue, so the property and the value are
            ' passed as the Invoke arguments in that order.
            Dim progressDelegate As New UpdateProgressBarDelegate(AddressOf ProgressBar.SetValue)
            ' Invoke is synchronous, so the caller waits until the UI thread has run SetValue.
            ' Background priority lets pending input and rendering run first.
            Me.Dispatcher.Invoke(progressDelegate, DispatcherPriority.Background, RangeBase.ValueProperty, value)

        Catch ex As Exception
            Dim strMessage As String = "UpdateProgressBar fout" & Environment.NewLine & ex.Message
            ' Any failure is reported in a message box titled with the "applicationTitle"
            ' application resource, and the exception is not rethrown.
            MessageBox.Show(Me, strMessage, System.Windows.Application.Current.Resources.Item("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub


    ''' <summary>
    ''' Refreshes control enablement whenever the media element is shown or hidden, for example by
    ''' TabSelectionChanged.
    ''' </summary>
    Private Sub VideoMediaElement_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        SetEnabled()
    End Sub

    ''' <summary>
    ''' Clearing the playing flag stops a later switch to the photo tab from pausing finished media,
    ''' and stops the TV tab from resuming it through the playing branch.
    ''' </summary>
    Private Sub VideoMediaElement_MediaEnded(sender As Object, e As System.Windows.RoutedEventArgs)
        m_bMediaElement_IsPlaying = False

        SetEnabled()
    End Sub

    ''' <summary>
    ''' Set when media opens. TabSelectionChanged reads it to decide whether to pause the media or
    ''' show it again.
    ''' </summary>
    Private Sub VideoMediaElement_MediaOpened(sender As Object, e As RoutedEventArgs)
        m_bMediaElement_IsPlaying = True
    End Sub

    ''' <summary>
    ''' A splitter resize changes the video area, so the live TV service is told to refit. Nothing
    ''' happens until the service exists.
    ''' </summary>
    Private Sub GridVideo_Splitter_Horizontal_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        If liveTVServices_TV IsNot Nothing Then
            liveTVServices_TV.WindowResized()
        End If
    End Sub

    ''' <summary>
    ''' Same handling for the vertical splitter, so resizing in either direction keeps the live TV
    ''' picture fitted.
    ''' </summary>
    Private Sub GridVideo_SplitterVertical_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        If liveTVServices_TV IsNot Nothing Then
            liveTVServices_TV.WindowResized()
        End If
    End Sub

End Class
