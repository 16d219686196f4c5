' Runs the main window's live TV tuner, a periodic status refresh, opening of picture and video
' files, PNG snapshots of media frames and printing of the selected picture. ChannelChanged starts
' the live service for the chosen channel or switches it, then starts statusTimer.
' DispatcherTimer_Tick stops and drops that service as soon as its Tick returns False. Both
' methods read and write the shared tuner and media-element flags, which decide whether a video
' file, live TV or a "no channel" message is shown. DoEvents pumps the dispatcher so status text
' repaints during blocking waits. For printing, DocBeginPrint must load currImage before
' DocPrintPage draws it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports QuadaLor.Request

Partial Public Class MainWindow
    Inherits Window

#Region "Algemene procedures"
    ''' <summary>
    ''' Starts live TV on the channel selected in the combo box, or switches the running service to
    ''' it. Returns at once while loading or when nothing is selected. On success it enables the
    ''' tuner controls, reapplies the mute state and records channelIndex_Last. If no service exists
    ''' after the retries, it disables those controls and shows a message. Exceptions are swallowed,
    ''' but Finally always hides the progress UI.
    ''' </summary>
    Private Sub ChannelChanged()
        Try
            If m_bIsLoading = True Then Exit Sub
            If combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex < 0 Then Exit Sub
            ' The wait cursor is reset only in Finally, so every exit, including the early Exit
            ' Sub on failure, restores the arrow.
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

            imgStatusbar_LogIn_Lock.Source = New BitmapImage(New Uri("Images/tv_" + m_strSmallImageSource + ".png", UriKind.Relative))
            labelSnapshot.Text = String.Empty
            labelSnapshot.Text = "Hauppauge: zoeken naar kanalen..."
            lblStatusbar_WaitingReason.Content = "Hauppauge: zoeken naar kanalen"
            lblStatusbar_WaitingReason.Visibility = Visibility.Visible
            pictureBox_TV.Visible = False
            WindowsFormsHost_TV.Visibility = Visibility.Hidden

            ' De progressbar van de statusbar:   
            ProgressBar.Value = 0
            ' The range is 0 to 4, but the retry loop below asks UpdateProgressBar for one step
            ' more on every attempt, up to 30 attempts.
            ProgressBar.Maximum = 4
            ProgressBar.Minimum = 0
            ProgressBar.Visibility = Visibility.Visible
            UpdateProgressBar(1)

            WindowsFormsHost_TV.Visibility = Visibility.Hidden
            ' Lets the hidden host and the status text render before the blocking tuner calls
            ' below.
            DoEvents()

            ' A playing video file loses its visible flag, so the tick handler stops calling
            ' ShowPosition and falls through to the live-TV branch.
            If m_bMediaElement_IsPlaying = True Then
                m_bMediaElement_IsVisible = False
            End If
            m_bHauppauge_IsPaused = False

            ' channels is indexed by combo box position, so the combo must be filled in the same
            ' order as channels, as OpenFormSettings does.
            channelIndex = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex
            Dim channel As TVServices.Core.Channel = channels(channelIndex)
            pictureBox_TV.Visible = False
            DoEvents()

            If liveTVServices_TV Is Nothing Then
                ' The service gets the Windows Forms picture box handle, so video appears in
                ' pictureBox_TV inside WindowsFormsHost_TV.
                liveTVServices_TV = serviceFactory.StartLiveTV(pictureBox_TV.Handle, channel)
            Else
                ' Muted during the switch; the user's choice is reapplied with SetMute(m_bIsMute)
                ' once a service runs.
                liveTVServices_TV.SetMute(True)
                ' If the switch fails, the current service is stopped before the reference is
                ' dropped and a new one is started; after a switch the running service stays.
                If liveTVServices_TV.SwitchToChannel(channel) = False Then
                    liveTVServices_TV.Stop()
                    liveTVServices_TV = Nothing
                End If
                If liveTVServices_TV Is Nothing Then liveTVServices_TV = serviceFactory.StartLiveTV(pictureBox_TV.Handle, channel)
            End If

            ' One retry after a 1 s pause, then up to 30 more, each followed by a 1 s sleep on the
            ' UI thread. In the worst case this blocks about 31 s, while DoEvents keeps the status
            ' line repainting.
            If liveTVServices_TV Is Nothing Then
                ' Ogenblikkelijk kijken is soms niet mogelijk. Dan opnieuw proberen met kleine vertraging:
                System.Threading.Thread.Sleep(1000)
                ' En daarna direct kijken:
                liveTVServices_TV = serviceFactory.StartLiveTV(pictureBox_TV.Handle, channel)
                ' en als het niet lukt, opnieuw proberen:
                Dim Wait As Integer = 30
                ' Teller counts down from 30, and the label shows Wait/Teller before the
                ' decrement. The first attempt reads 30/30 and the last 30/1. A success on the
                ' third attempt leaves Teller at 27 and ends the loop.
                Dim Teller As Integer = Wait
                Do Until ((liveTVServices_TV IsNot Nothing) Or Teller < 1)
                    liveTVServices_TV = serviceFactory.StartLiveTV(pictureBox_TV.Handle, channel)
                    System.Threading.Thread.Sleep(1000)
                    If channel IsNot Nothing Then
                        lblStatusbar_WaitingReason.Content = "Hauppauge: zoeken naar " & channel.PreferredName & " - " & Wait.ToString & "/" & Teller.ToString
                    Else
                        lblStatusbar_WaitingReason.Content = "Hauppauge: zoeken - " & Teller.ToString
                    End If
                    UpdateProgressBar(ProgressBar.Value + 1)
                    Teller = Teller - 1
                    DoEvents()
                Loop
            End If

            ' On failure, every tuner control is disabled and the method exits; the timer keeps
            ' running for the file buttons. The Finally block still hides the progress bar and
            ' restores the cursor.
            If liveTVServices_TV Is Nothing Then
                pictureBox_TV.Visible = False
                WindowsFormsHost_TV.Visibility = Visibility.Hidden
                m_bHauppauge_IsVisible = False
                m_bHauppauge_IsPlaying = False
                slider_RibbonTab_Start_Audio.IsEnabled = False
                checkbox_RibbonTab_Start_Audio_Mute.IsEnabled = False
                button_RibbonTab_Start_VideoSource_Channel_Down.IsEnabled = False
                button_RibbonTab_Start_VideoSource_Channel_Up.IsEnabled = False
                button_RibbonTab_Start_SnapShot_Pause.IsEnabled = False
                button_RibbonTab_Start_SnapShot_Play.IsEnabled = False
                button_RibbonTab_Start_Record_Record_Start.IsEnabled = False
                button_RibbonTab_Start_Record_Record_Stop.IsEnabled = False
                button_RibbonTab_Start_SnapShot_SnapShot.IsEnabled = False
                ribbonApplicationMenuMenuItem_Settings_Video_Picture.IsEnabled = False
                ' Cleared here and set again only on the success path below.
                m_bServiceFactoryIsPresent = False
                imgStatusbar_LogIn_Lock.Source = New BitmapImage(New Uri("Images/tv_" + m_strSmallImageSource + ".png", UriKind.Relative))
                lblStatusbar_LogIn_Status.Content = "Hauppauge niet beschikbaar"
                Dim strDisplayMessage As String = "Er is geen Hauppauge TV ingesteld."
                System.Windows.MessageBox.Show(Me, strDisplayMessage, CStr(System.Windows.Application.Current.Resources("applicationTitle")), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                Exit Sub
            End If


            ' Falls back to the combo text when no channel object was found.
            If channel IsNot Nothing Then
                lblStatusbar_LogIn_Status.Content = "Hauppauge: " & channel.PreferredName
            Else
                lblStatusbar_LogIn_Status.Content = "Hauppauge: " & combobox_RibbonTab_Start_VideoSource_Channels.Text
            End If
            pictureBox_TV.Visible = True
            WindowsFormsHost_TV.Visibility = Visibility.Visible
            m_bMediaElement_IsVisible = False
            ' The status timer starts only after a working service exists, so its tick can watch
            ' the new service.
            statusTimer.Start()
            slider_RibbonTab_Start_Audio.IsEnabled = True
            checkbox_RibbonTab_Start_Audio_Mute.IsEnabled = True
            button_RibbonTab_Start_VideoSource_Channel_Down.IsEnabled = True
            button_RibbonTab_Start_VideoSource_Channel_Up.IsEnabled = True
            button_RibbonTab_Start_SnapShot_Pause.IsEnabled = True
            button_RibbonTab_Start_SnapShot_Play.IsEnabled = True
            button_RibbonTab_Start_Record_Record_Start.IsEnabled = True
            button_RibbonTab_Start_Record_Record_Stop.IsEnabled = True
            button_RibbonTab_Start_SnapShot_SnapShot.IsEnabled = True
            ribbonApplicationMenuMenuItem_Settings_Video_Picture.IsEnabled = True

            ' Restores the user's mute choice after the forced mute during a switch.
            liveTVServices_TV.SetMute(m_bIsMute)

            m_bServiceFactoryIsPresent = True
            imgStatusbar_LogIn_Lock.Source = New BitmapImage(New Uri("Images/video_camera_" + m_strSmallImageSource + ".png", UriKind.Relative))
            ' Records the last channel that actually played; the failure path leaves it unchanged.
            channelIndex_Last = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex

            m_bHauppauge_IsVisible = True
            m_bHauppauge_IsPlaying = True

        Catch ex As Exception
        Finally
            ProgressBar.Visibility = Visibility.Hidden
            lblStatusbar_WaitingReason.Visibility = Visibility.Hidden
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Arrow
            labelSnapshot.Text = String.Empty
            ' Runs on every exit, including failure, so the audio controls follow the final tuner
            ' state.
            SetAudioEnabled()
        End Try
    End Sub

    ''' <summary>
    ''' Widens the window by one unit and narrows it again to force a layout pass. If that throws,
    ''' it toggles WindowState twice, which ends in the original state.
    ''' </summary>
    Private Sub ForceResize()
        Try
            Me.Width = Me.Width + 1
            Me.Width = Me.Width - 1
        Catch ex As Exception
            If WindowState = System.Windows.WindowState.Maximized Then
                WindowState = System.Windows.WindowState.Normal
                WindowState = System.Windows.WindowState.Maximized
            Else
                WindowState = System.Windows.WindowState.Maximized
                WindowState = System.Windows.WindowState.Normal
            End If
        End Try
    End Sub

#Region "Function FindAncestor"
    ''' <summary>
    ''' Walks up VisualTreeHelper.GetParent from current, which itself is tested first. Returns the
    ''' first element of type T, or Nothing once the root is passed.
    ''' </summary>
    Private Function FindAncestor(Of T As DependencyObject)(ByVal current As DependencyObject) As T
        ' check if this is the end of the tree
        Do
            If TypeOf current Is T Then
                Return DirectCast(current, T)
            End If
            current = VisualTreeHelper.GetParent(current)
        Loop While current IsNot Nothing
        Return Nothing
    End Function
#End Region

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1004:GenericMethodsShouldProvideTypeParameter")>
    Public Function FindVisualChild(Of T As DependencyObject)(ByVal obj As DependencyObject) As T
        Try
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    Return DirectCast(child, T)
                Else
                    Dim childOfChild As T = FindVisualChild(Of T)(child)
                    If childOfChild IsNot Nothing Then
                        Return childOfChild
                    End If
                End If
            Next i
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Measures the element with unlimited space and converts DesiredSize with CInt, which rounds
    ''' halves to even (10.5 becomes 10, 11.5 becomes 12). The values are device-independent units
    ''' taken straight from DesiredSize. When the test fails, the default 0x0 Size is returned.
    ''' </summary>
    Private Function GetElementPixelSize(ByVal element As UIElement) As System.Drawing.Size
        Try
            Dim pixelSize As System.Drawing.Size

            If (Not element.DesiredSize.IsEmpty) Then
                element.Measure(New System.Windows.Size(Double.PositiveInfinity, Double.PositiveInfinity))
                pixelSize = New System.Drawing.Size() With {
                    .Width = CInt(element.DesiredSize.Width),
                    .Height = CInt(element.DesiredSize.Height)
                }
            End If

            Return pixelSize
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Grabs the frame at position seconds. A muted MediaPlayer with scrubbing enabled renders a
    ''' frame while paused after a seek. The method sleeps waitTime seconds on the calling thread
    ''' for the open and seek to finish. It then draws the frame through a DrawingVisual into a
    ''' bitmap at screen DPI and saves a PNG under a new temp name. Returns that path, or Nothing on
    ''' any exception.
    ''' </summary>
    Private Function GetListBoxPicture_URL_FullPath(mediaFile As String, waitTime As Integer, position As Integer) As String
        Try
            GetListBoxPicture_URL_FullPath = Nothing
            Dim player As New MediaPlayer() With {
                .Volume = 0,
                .ScrubbingEnabled = True
            }
            player.Open(New Uri(mediaFile))
            player.Pause()
            player.Position = TimeSpan.FromSeconds(position)
            System.Threading.Thread.Sleep(waitTime * 1000)
            ' DPI comes from the TV host's window handle. The scale maps 96-dpi units to pixels:
            ' at 144 dpi a 1280x720 video gives a 1920x1080 bitmap. The horizontal DPI scales both
            ' width and height.
            Dim screenGraphics As Graphics = Graphics.FromHwnd(WindowsFormsHost_TV.Handle)
            Dim dpiX As Double = screenGraphics.DpiX
            Dim dpiY As Double = screenGraphics.DpiY
            screenGraphics.Dispose()
            Dim scale As Double = dpiX / 96
            ' NaturalVideoWidth and NaturalVideoHeight stay 0 until the media has opened. If
            ' waitTime is too short, the zero-sized RenderTargetBitmap throws and the method
            ' returns Nothing.
            Dim videoSize As New System.Drawing.Size(player.NaturalVideoWidth, player.NaturalVideoHeight)
            Dim pixelWidth As Integer = CInt(videoSize.Width * scale)
            Dim pixelHeight As Integer = CInt(videoSize.Height * scale)
            Dim renderTarget As New RenderTargetBitmap(pixelWidth, pixelHeight, dpiX, dpiY, PixelFormats.Pbgra32)
            Dim videoVisual As New DrawingVisual()
            Dim snapshotFrame As BitmapFrame
            Dim fileName As String
            Dim outputStream As FileStream
            Using context As DrawingContext = videoVisual.RenderOpen()
                ' The rectangle is in device-independent units at natural size. Because the
                ' target's DPI matches the scale, it fills the whole pixel buffer.
                context.DrawVideo(player, New Rect(0, 0, videoSize.Width, videoSize.Height))
            End Using
            renderTarget.Render(videoVisual)
            ' A frozen copy is handed to the encoder.
            snapshotFrame = TryCast(BitmapFrame.Create(renderTarget).GetCurrentValueAsFrozen(), BitmapFrame)
            Dim encoder As New PngBitmapEncoder()
            encoder.Frames.Add(snapshotFrame)
            fileName = GetTempPictureName(".png")
            outputStream = New FileStream(fileName, FileMode.Create)
            ' The inner Try closes the stream and the player even when Save fails; the outer Catch
            ' then returns Nothing.
            Try
                encoder.Save(outputStream)
            Finally
                outputStream.Close()
                player.Close()
            End Try
            GetListBoxPicture_URL_FullPath = fileName
        Catch ex As Exception
            GetListBoxPicture_URL_FullPath = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deze geeft de filename van een tempfile terug. Deze tempfile komt standaard in de opslagmap TempPictures.
    ''' </summary>
    ''' <returns></returns>
    Private Function GetTempPictureName(sFileNameExtension As String) As String
        Try
            ' The prefix is the roaming AppData folder, a fixed subfolder and a name holding year,
            ' month and day. Format with "00" pads month and day, so month 3 becomes 03.
            Dim TempPictureURL_FullPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            TempPictureURL_FullPath = TempPictureURL_FullPath & "\MeldaVik\Database Test\TempPictures\MeldaVik_Snapshot_" & Year(Now).ToString & "_" & Format(Month(Now), "00") & "_" & Format(Microsoft.VisualBasic.DateAndTime.Day(Now), "00") & "_"
            Dim iNumber As Integer = 0
            Dim FileName As String
            ' Tries counters 1, 2, 3 and so on until Dir$ finds no file of that name. If _1.png
            ' and _2.png exist, _3.png is returned. Str puts a leading space before positive
            ' numbers; Trim removes it.
            Do
                iNumber = iNumber + 1
                FileName = TempPictureURL_FullPath & Trim(Str(iNumber)) & sFileNameExtension
            Loop While Dir$(FileName) <> ""
            ' Created after the search, since Dir$ simply finds nothing in a missing folder.
            ' CreateDirectory does nothing when the folder exists. Errors return String.Empty.
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(FileName))
            Return FileName
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

#End Region

#Region "Timer"
    ' An event handler
    Public Sub DispatcherTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)

        ' First checks the live service: Tick returning False means the link is gone. The service
        ' is then stopped and dropped, the host is hidden, and every tuner flag, recording
        ' included, is reset. The user is told to restart through the video source button.
        Try
            ' When both the video file and live TV claim to be visible, live TV wins by clearing
            ' the media flag.
            If m_bMediaElement_IsVisible And m_bHauppauge_IsVisible = True Then
                m_bMediaElement_IsVisible = False
            End If

            labelSnapshot.Text = String.Empty
            If liveTVServices_TV IsNot Nothing Then
                If liveTVServices_TV.Tick = False Then
                    liveTVServices_TV.Stop()
                    liveTVServices_TV = Nothing
                    labelSnapshot.Text = "Verbinding verbroken: klik op 'Videobron' om te herstarten"
                    WindowsFormsHost_TV.Visibility = Visibility.Hidden
                    pictureBox_TV.Visible = False
                    imgPause.Visibility = Visibility.Hidden
                    m_bHauppauge_IsVisible = False
                    m_bHauppauge_IsPaused = False
                    m_bHauppauge_IsPlaying = False
                    m_bHauppauge_IsRecording = False
                End If
            End If

            ' Order of priority: a visible media file updates its position. Otherwise a running,
            ' visible service refreshes the pause overlay. Otherwise, only on the TV tab,
            ' channelIndex becomes -1 and the "no channel" message appears.
            If m_bMediaElement_IsVisible Then
                ShowPosition()

            ElseIf (liveTVServices_TV IsNot Nothing And m_bHauppauge_IsVisible = True) Then
                txt_RibbonTab_Start_SnapShot_Duration.Text = String.Empty

                ' Pause is shown only visually, by hiding the host and showing imgPause. This
                ' branch makes no call on the service.
                If m_bHauppauge_IsPaused = True Then
                    WindowsFormsHost_TV.Visibility = Visibility.Hidden
                    pictureBox_TV.Visible = False
                    imgPause.Visibility = Visibility.Visible
                Else
                    WindowsFormsHost_TV.Visibility = Visibility.Visible
                    pictureBox_TV.Visible = True
                    imgPause.Visibility = Visibility.Hidden
                End If
            ElseIf TabSource.SelectedIndex = TabNames.TabName_TV Then
                ' Alleen uitvoeren als er geen foto wordt getoond en er geen mediaelement actief is
                txt_RibbonTab_Start_SnapShot_Duration.Text = String.Empty
                labelSnapshot.Text = "Geen kanaal actief: klik op 'Videobron' om te herstarten"
                channelIndex = -1
                SetEnabled()

            End If

            ' Runs on every tick whatever branch was taken; the TV-tab branch calls SetEnabled
            ' twice.
            SetEnabled()

        Catch ex As Exception
        End Try


        ' A separate Try, so an exception in the TV part above does not stop the file buttons from
        ' refreshing.
        Try

            button_RibbonTab_Start_File_Paste.IsEnabled = False
            ' Paste is enabled when the clipboard holds either an image or a file drop list.
            If System.Windows.Clipboard.ContainsImage = True Then
                button_RibbonTab_Start_File_Paste.IsEnabled = True
            ElseIf System.Windows.Clipboard.ContainsFileDropList = True Then
                button_RibbonTab_Start_File_Paste.IsEnabled = True
            End If

            Dim Enabled As Boolean = False
            ' Copy, delete and both print commands depend only on a list selection, so printing is
            ' offered only when DocBeginPrint has a picture to load.
            If listCurrentPictures.SelectedItem IsNot Nothing Then
                Enabled = True
            End If

            button_RibbonTab_Start_File_Copy.IsEnabled = Enabled
            button_RibbonTab_Start_File_Delete.IsEnabled = Enabled
            button_RibbonTab_Start_File_Print.IsEnabled = Enabled
            RibbonApplicationMenuMenuItem_Print.IsEnabled = Enabled

            ' A one-shot flag: the on-top checkbox is reapplied on the next tick after a drop,
            ' then the flag is cleared.
            If m_bHasBeenDropped = True Then
                Me.Topmost = checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked
                m_bHasBeenDropped = False
            End If

        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Printing Procedures"

    ''' <summary>
    ''' Resets the page counter and loads the selected picture's file into currImage, which
    ''' DocPrintPage then reads.
    ''' </summary>
    Private Sub DocBeginPrint(sender As Object, e As PrintEventArgs)

        ' Initialiseer actueel paginanr in de printbuffer:
        m_iCurrentPage = 0

        ' Selecteer brondocument:
        Dim printedPicture As CurrentPicture = DirectCast(listCurrentPictures.SelectedItem, CurrentPicture)

        ' Image.FromFile keeps the file open until currImage is disposed.
        currImage = Image.FromFile(printedPicture.ListBoxPicture_URL_FullPath)

    End Sub

    ''' <summary>
    ''' Prints one page. It selects frame m_iCurrentPage of currImage, copies it through an
    ''' in-memory BMP, scales it to the margin width with aspect kept and centres it vertically.
    ''' HasMorePages is set to False, so a single page is printed.
    ''' </summary>
    Private Sub DocPrintPage(sender As Object, e As PrintPageEventArgs)

        Try
            ' Selecteer brondocument current
            currImage.SelectActiveFrame(System.Drawing.Imaging.FrameDimension.Page, m_iCurrentPage)

            ' Vul tijdelijk memory image:
            Using MemoryStr = New MemoryStream()
                ' The BMP copy holds just the selected frame as a plain bitmap.
                currImage.Save(MemoryStr, ImageFormat.Bmp)
                MemoryStr.Position = 0
                Dim Bm As System.Drawing.Bitmap
                Bm = Image.FromStream(MemoryStr)
                Dim LeftMargin As Integer
                Dim TopMargin As Integer
                Dim PrintWidth As Integer
                Dim PrintHeight As Integer
                Dim SizeRatio As Double
                LeftMargin = e.MarginBounds.Left
                TopMargin = e.MarginBounds.Top
                PrintWidth = e.MarginBounds.Width
                PrintHeight = e.MarginBounds.Height
                ' Example: margins 650x900 and a 1300x1000 picture give a ratio of 0.5 and a
                ' height of 500. The top moves down by 450 - 250 = 200.
                SizeRatio = PrintWidth / Bm.Width
                PrintHeight = Bm.Height * SizeRatio
                TopMargin = TopMargin + (e.MarginBounds.Height \ 2) - (PrintHeight \ 2)
                e.Graphics.DrawImage(Bm, LeftMargin, TopMargin, PrintWidth, PrintHeight)
                Bm.Dispose()
            End Using

        Catch ex As Exception
        End Try

        e.HasMorePages = False

    End Sub

#End Region

#Region "DoEvents"
    ''' <summary>
    ''' Pushes a nested dispatcher frame and queues ExitFrame at Background priority. Queued work of
    ''' higher priority, such as rendering and input, runs before the frame ends. Event handlers can
    ''' therefore re-enter the window while a caller waits here.
    ''' </summary>
    Private Sub DoEvents()

        ' http://stackoverflow.com/questions/4502037/where-is-the-application-doevents-in-wpf
        ' Volgens MS is dit goed, en geeft toch geen args mee => http://msdn.microsoft.com/en-us/library/system.windows.threading.dispatcherobject.dispatcher.aspx
        Try
            Dim frame As New DispatcherFrame()
            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New System.Windows.Threading.DispatcherOperationCallback(AddressOf ExitFrame), frame)
            Dispatcher.PushFrame(frame)
        Catch ex As Exception
        End Try

    End Sub

    ' http://msdn.microsoft.com/en-us/library/system.windows.threading.dispatcherframe.aspx
    Private Function ExitFrame(f As Object) As Object
        Try
            ' Clearing Continue ends the PushFrame loop started in DoEvents.
            DirectCast(f, DispatcherFrame).[Continue] = False
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

#End Region

#Region "Mediahandeling Windows"

    ''' <summary>
    ''' Dispatcher.Invoke runs ShowNamedPipeMediaElement synchronously on the window's thread, so a
    ''' caller on another thread waits until it returns. Failures appear in a message box. Topmost
    ''' is reapplied from the checkbox either way.
    ''' </summary>
    Public Sub HandleNamedPipe_OpenRequest(sMijnCommand As String)
        Try
            Dispatcher.Invoke(
              Sub()
                  ShowNamedPipeMediaElement(sMijnCommand)
              End Sub
            )
        Catch ex As Exception
            Dim strDisplayMessage As String = "HandleNamedPipe_OpenRequest fout" & Environment.NewLine & ex.Message
            System.Windows.MessageBox.Show(Me, strDisplayMessage, CStr(System.Windows.Application.Current.Resources("applicationTitle")), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Finally
            Try
                Me.Topmost = checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked
            Catch ex As Exception
            End Try
        End Try
    End Sub

#End Region

#Region "Openen ruimere procedures"

    ''' <summary>
    ''' Drops Topmost so the modal settings dialog is not hidden behind the window. Afterwards it
    ''' reloads the channel list from serviceFactory and reselects channelIndex when that index is
    ''' still in range. Topmost is restored in Finally.
    ''' </summary>
    Private Sub OpenFormSettings()
        Try
            Me.Topmost = False
            Dim settingsWindow As New windowSettings
            settingsWindow.ShowDialog()
            combobox_RibbonTab_Start_VideoSource_Channels.Items.Clear()
            channels = serviceFactory.GetAllChannels()
            For Each channel As TVServices.Core.Channel In channels
                ' Items read "number - name" at the same positions as in channels, which
                ' ChannelChanged relies on.
                combobox_RibbonTab_Start_VideoSource_Channels.Items.Add(channel.PreferredNumber & " - " & channel.PreferredName)
            Next channel
            If channelIndex > -1 AndAlso combobox_RibbonTab_Start_VideoSource_Channels.Items.Count > 0 AndAlso channelIndex < combobox_RibbonTab_Start_VideoSource_Channels.Items.Count Then
                combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex = channelIndex
            End If
        Catch ex As Exception
        Finally
            Try
                Me.Topmost = checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Each chosen file is tested by loading it into imgImage. Only files that load are added to
    ''' currentPictures, with a generic icon as CurrentImage. The last entry of the collection is
    ''' then selected, previewed and shown on the photo tab.
    ''' </summary>
    Private Sub OpenPictureFile()
        Try
            lblStatusbar_CurrentStatus.Content = "Gereed"
            Dim openFileDialog As New OpenFileDialog() With {
                .InitialDirectory = m_strLastSearchPath,
                .Multiselect = True,
                .DefaultExt = ".png",
                .Filter = "Foto bestanden|*.jpg;*.jpeg;*.gif;*.png;*.bmp|All files (*.*)|*.*"
            }
            If openFileDialog.ShowDialog() Then
                lblStatusbar_CurrentStatus.Content = "Kopiëren fotobestand..."
                For Each fileName As String In openFileDialog.FileNames
                    Dim bIsPicture As Boolean = False
                    Try
                        ' The load test also works as a preview and remembers the folder for the
                        ' next dialog.
                        imgImage.Source = New BitmapImage(New Uri(fileName))
                        bIsPicture = True
                        m_strLastSearchPath = System.IO.Path.GetDirectoryName(fileName)
                    Catch ex As Exception
                    End Try
                    If bIsPicture = True Then
                        currentPictures.Add(New CurrentPicture With {
                            .ListBoxPicture_URL_FullPath = fileName,
                            .Source_URL_FullPath = fileName,
                            .Type = "Foto",
                            .CurrentImage = New BitmapImage(New Uri("Images/picturemanager_" & m_strLargeImageSource & ".png", UriKind.Relative))
                        })
                    Else
                        ' A failed file replaces the status text, and later successful files do
                        ' not overwrite it.
                        lblStatusbar_CurrentStatus.Content = "Het bestand bevat geen afbeelding"
                    End If
                Next
                If currentPictures.Count > 0 Then
                    With listCurrentPictures
                        .ItemsSource = currentPictures
                        .Items.Refresh()
                        .Visibility = Visibility.Visible
                        ' Selects the last entry of the whole collection. That is the newest
                        ' loaded file, or an older picture when none of this batch loaded.
                        .SelectedItem = currentPictures((currentPictures.Count - 1))
                        .IsSynchronizedWithCurrentItem = True ' TRUE om het selected item syncroniseren met de waarden van dit object.
                        .BringIntoView()
                        .UpdateLayout()
                        .ScrollIntoView(.SelectedItem)
                        If TabSource.SelectedIndex <> TabNames.TabName_Photo Then
                            TabSource.SelectedIndex = TabNames.TabName_Photo   ' 0 is de reguliere lijst van files en pictures
                        End If
                        Dim current As CurrentPicture = DirectCast(.SelectedItem, CurrentPicture)
                        If current IsNot Nothing Then
                            imgImage.Visibility = Visibility.Visible
                            imgImage.Source = New BitmapImage(New Uri(current.ListBoxPicture_URL_FullPath))
                            If TabSource.SelectedIndex <> TabNames.TabName_Photo Then
                                TabSource.SelectedIndex = TabNames.TabName_Photo   ' 0 is de reguliere lijst van files en pictures
                            End If
                        Else : imgImage.Visibility = Visibility.Hidden
                        End If
                    End With
                End If
            End If
        Catch ex As Exception
        Finally
            ' Appends "gereed" only when no file failed, because a failure replaced the "Kopiëren"
            ' text.
            If (lblStatusbar_CurrentStatus.Content.ToString = "Kopiëren fotobestand...") Then lblStatusbar_CurrentStatus.Content = "Kopiëren fotobestand... gereed"
        End Try
    End Sub

    ''' <summary>
    ''' Single-file choice. The media flags are cleared before ShowVideoFile runs, and the folder is
    ''' remembered for the next dialog.
    ''' </summary>
    Private Sub OpenVideoFile()
        Try
            lblStatusbar_CurrentStatus.Content = "Gereed"
            Dim openFileDialog As New OpenFileDialog() With {
            .InitialDirectory = m_strLastVideoPath,
            .Multiselect = False,
            .DefaultExt = ".ts",
             .Filter = "Video Files (*.avi;*.mpg;*.mkv;*.ts;*.dvr-ms;*.mp3;*.mp4;*.mov;*.flv;*.wmv;*.wtv;*.gif;*.vob;*.yuv)|*.avi;*.mpg;*.mkv;*.ts;*.dvr-ms;*.mp3;*.mp4;*.mov;*.flv;*.wmv;*.wtv;*.gif;*.vob;*.yuv|All files (*.*)|*.*"
            }
            If openFileDialog.ShowDialog() Then
                m_bMediaElement_IsPlaying = False
                m_bMediaElement_IsPaused = False
                m_bMediaElement_IsVisible = False
                lblStatusbar_CurrentStatus.Content = "Kopiëren videobestand..."
                For Each fileName As String In openFileDialog.FileNames
                    ShowVideoFile(fileName)
                    m_strLastVideoPath = System.IO.Path.GetDirectoryName(fileName)
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

End Class
