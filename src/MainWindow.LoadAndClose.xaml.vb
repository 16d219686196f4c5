' Brings the main window up and takes it down. On load it resets the ribbon and the picture list,
' starts a one-second status timer and opens a named-pipe server for open requests. It then probes
' the WinTVPublic service factory, and either starts live TV on the last used channel or hides the
' TV tab and disables its settings menu items. On close it stops live TV and media playback, saves
' window geometry, options, channel and tab to the current-user registry, and shuts helper windows
' and the pipe server. ParseMijnCommand checks a start-up line of the form "[...] (number) rest"
' and keeps the rest in m_strMyCommand.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Effects
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports QuadaLor.NamedPipeAPI
Imports QuadaLor.NamedPipeAPI.NamedPipeManager
Imports QuadaLor.Request

Partial Public Class MainWindow
    Inherits Window

#Region "Global Variables"

#End Region

#Region "Controls"
#End Region

#Region "Form"
    ''' <summary>
    ''' Runs as three independent Try blocks (UI reset, pipe server, TV probe), so a failure in one
    ''' still lets the next run. Only the third block's Finally clears m_bIsLoading and re-enables
    ''' the UI.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Stays True through all three blocks until the Finally of the TV block resets it just
        ' before SetEnabled and TabSelectionChanged.
        m_bIsLoading = True
        Try
            SetDisabled()

            VideoMediaElement.Visibility = Visibility.Hidden

            RibbonTab_Start_SnapShot.Visibility = Visibility.Hidden
            RibbonTab_Start_Record.Visibility = Visibility.Hidden
            RibbonTab_Start_VideoSource.Visibility = Visibility.Hidden
            RibbonTab_Start_Audio.Visibility = Visibility.Hidden

            'tabTV(Camera) vars
            labelSnapshot.Text = String.Empty

            label_RibbonTab_Start_Record_Recording.Visibility = Visibility.Hidden

            'Ribbon 'Image'
            ProgressBar.IsIndeterminate = False
            ProgressBar.Visibility = Visibility.Hidden

            lblStatusbar_WaitingReason.Visibility = Visibility.Hidden

            button_RibbonTab_Start_File_Copy.IsEnabled = False
            button_RibbonTab_Start_File_Delete.IsEnabled = False
            button_RibbonTab_Start_File_Print.IsEnabled = False
            button_RibbonTab_Start_File_Paste.IsEnabled = False

            txt_RibbonTab_Start_SnapShot_Duration.Text = String.Empty

            ' A fresh collection on every load. Items.Clear must come before ItemsSource is set,
            ' because WPF throws when ItemsSource is assigned while Items still holds entries.
            currentPictures = New ObservableCollection(Of CurrentPicture)()

            'List Current Pictures
            listCurrentPictures.Items.Clear()
            listCurrentPictures.ItemsSource = currentPictures

            'imgLoading
            statusTimer = New DispatcherTimer()
            ' DispatcherTimer ticks on the UI thread, so DispatcherTimer_Tick may touch controls
            ' directly. New TimeSpan(0, 0, 1) gives one tick per second.
            AddHandler statusTimer.Tick, AddressOf DispatcherTimer_Tick
            statusTimer.Interval = New TimeSpan(0, 0, 1)
            statusTimer.Start()
        Catch ex As Exception
            ' Failures in the UI reset are only reported. Loading carries on to the pipe server
            ' and TV probe.
            Dim strError As String = ex.Message & Environment.NewLine &
                                     "MainWindow_Loaded. Stap 1."
            MessageBox.Show(Me, strError, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try

        Try
            ' The handler is attached after StartServer. Any exception from constructing or
            ' starting the server is shown, and the load continues without it.
            PipeManager = New NamedPipeManager(m_strNamedPipeName)
            PipeManager.StartServer()
            AddHandler PipeManager.ReceiveString, AddressOf HandleNamedPipe_OpenRequest
        Catch ex As Exception
            Dim strError As String = "MainWindow_Loaded" & Environment.NewLine & Environment.NewLine
            strError += ex.Message
            MessageBox.Show(Me, strError, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try

        Try
            Dim bHauppauge As Boolean = False

            'kijk of er gebruikt kan worden gemaakt van de Hauppauge TV-kaart
            currentChannels = New ObservableCollection(Of ChannelInformation)

            If currentChannels IsNot Nothing Then
                If currentChannels.Count > 0 Then

                    boards = WinTVPublic.ServiceFactory.GetInstance.GetBoards()

                    For Each board As TVServices.Core.Board In boards
                        If board.Present Then
                            bHauppauge = True
                        End If
                    Next
                End If
            End If

            ' Probe path. Any exception from GetInstance or GetAllChannels lands in the Catch
            ' below, which hides the TV tab and disables the three video settings items with an
            ' explanatory header.
            If bHauppauge = False Then
                Try
                    serviceFactory = WinTVPublic.ServiceFactory.GetInstance()
                    channels = serviceFactory.GetAllChannels()

                    ' An empty channel list marks channelIndex as -1, meaning no channel is
                    ' selected.
                    If channels.Count = 0 Then
                        channelIndex = -1
                    End If
                    ' The factory answered, so the card is there. Without channels the setup below
                    ' says so once, and <menu><Instellingen> stays open to scan for them.
                    bHauppauge = True

                Catch ex As Exception
                    m_bServiceFactoryIsPresent = False
                    channelIndex = -1

                    'tab 'Camera'
                    Tab_TV.Visibility = Visibility.Hidden

                    '#MenuToolbar
                    ribbonApplicationMenuMenuItem_Settings_Channels.IsEnabled = False
                    ribbonApplicationMenuMenuItem_Settings_Channels.Header = "Video kanalen niet beschikbaar (geen Hauppauge)"
                    ribbonApplicationMenuMenuItem_Settings_Video_Picture.IsEnabled = False
                    ribbonApplicationMenuMenuItem_Settings_Video_Picture.Header = "Beeldinstellingen niet beschikbaar (geen Hauppauge)"
                    ribbonApplicationMenuMenuItem_Settings_Video_Status.IsEnabled = False
                    ribbonApplicationMenuMenuItem_Settings_Video_Status.Header = "Status videoverbinding niet beschikbaar (geen Hauppauge)"
                End Try
            End If

            ' The splash is closed before any of the message boxes below can appear. The Finally
            ' closes it again on every path.
            My.Application.CloseSplash()

            ' With the card confirmed, the factory and channel list are fetched again.
            ' m_bServiceFactoryIsPresent is set before any live TV is attempted.
            If bHauppauge = True Then 'neem afbeelding van live video kanaal bevestigt
                serviceFactory = WinTVPublic.ServiceFactory.GetInstance()
                channels = serviceFactory.GetAllChannels()
                m_bServiceFactoryIsPresent = True

                ' No active channels gives a single information message. channelIndex -1 then
                ' leaves the combo with no selection at the SelectedIndex assignment below.
                If channels.Count = 0 Then
                    Dim strError As String = "Er zijn geen kanalen geactiveerd." & Environment.NewLine &
                                             "Activeer de kanalen in 'WinTV v8.5', of ga via <menu><Instellingen> naar de instellingen voor Hauppauge."
                    MessageBox.Show(Me, strError, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                    channelIndex = -1
                End If

                'compile Channel Combo 
                Dim i As Integer = 0
                For Each channel As TVServices.Core.Channel In channels
                    ' Each combo entry reads "PreferredNumber - PreferredName", e.g. 5 and "News"
                    ' give "5 - News". MainWindow_Closed saves this same text as LastChannel.
                    ' Combo positions match positions in channels because both come from this one
                    ' loop.
                    Me.combobox_RibbonTab_Start_VideoSource_Channels.Items.Add(CStr(channel.PreferredNumber) & " - " & channel.PreferredName)

                    'select here
                    If (CStr(channel.PreferredNumber) & " - " & channel.PreferredName = m_strLastChannel) Then
                        ' If two channels produce the same text, the later index wins, because the
                        ' loop keeps overwriting m_iLastIndexVideo.
                        m_iLastIndexVideo = i
                    End If
                    i += 1
                Next
                ' SelectedIndex -1 clears the selection when no channels exist.
                combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex = channelIndex

                ' Live TV starts on load only when the saved tab is "1", a last channel was saved,
                ' and that channel was found in the list above. LastTab is saved as the tab index
                ' in string form.
                If m_strLastTab = "1" AndAlso m_strLastChannel <> "" AndAlso
                   m_iLastIndexVideo > -1 Then    'start scherm is TV camera

                    TabSource.SelectedIndex = TabNames.TabName_TV
                    RibbonTab_Start_SnapShot.Visibility = Visibility.Visible
                    RibbonTab_Start_Record.Visibility = Visibility.Visible
                    RibbonTab_Start_VideoSource.Visibility = Visibility.Visible
                    RibbonTab_Start_Audio.Visibility = Visibility.Visible
                    channelIndex = m_iLastIndexVideo

                    ' neem afbeelding van het live video kanaal

                    combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex = channelIndex

                    If liveTVServices_TV Is Nothing Then
                        ' m_iLastIndexVideo indexes channels directly. This holds because the
                        ' combo was filled from channels in the same order.
                        Dim channel As TVServices.Core.Channel = channels(m_iLastIndexVideo)
                        liveTVServices_TV = serviceFactory.StartLiveTV(Me.pictureBox_TV.Handle, channel)
                        ' If StartLiveTV gives Nothing, ChannelChanged is called and the field is
                        ' checked again. If it is still Nothing, the flag is cleared and the sub
                        ' leaves. Finally still runs, so the status bar and SetEnabled are still
                        ' handled, but the Activate/Focus block at the end is skipped.
                        If liveTVServices_TV Is Nothing Then
                            ChannelChanged()

                            If liveTVServices_TV Is Nothing Then
                                m_bServiceFactoryIsPresent = False
                                Exit Sub
                            End If
                        Else
                            ' Mute follows m_bIsMute, and the three state flags record a visible,
                            ' playing, unpaused picture. MainWindow_SizeChanged reads these flags.
                            liveTVServices_TV.SetMute(m_bIsMute)

                            m_bHauppauge_IsVisible = True
                            m_bHauppauge_IsPlaying = True
                            m_bHauppauge_IsPaused = False
                        End If
                    End If
                End If

                'Set lastused Channel in Combo
                If m_iLastIndexVideo > -1 Then
                    ' A found last channel overrides the selection made above. Otherwise the
                    ' current channelIndex, possibly -1, is kept in channelIndex_Last.
                    combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex = m_iLastIndexVideo   'laatestgebruikte kanaal
                Else    ' the recent use channel is not a valid entry (maybe invalidated ?) then SelectedIndex = ChannelIndex
                    channelIndex_Last = channelIndex
                End If

                m_bServiceFactoryIsPresent = True
            Else
                m_bServiceFactoryIsPresent = False
                channelIndex = -1

                imgStatusbar_LogIn_Lock.Source = New BitmapImage(New Uri("Images/" + "tv_no_" + m_strSmallImageSource + ".png", UriKind.Relative))
                lblStatusbar_LogIn_Status.Content = "Hauppauge niet beschikbaar"

                'tab 'Camera'
                Tab_TV.Visibility = Visibility.Hidden

                '#MenuToolbar
                ribbonApplicationMenuMenuItem_Settings_Channels.IsEnabled = False
                ribbonApplicationMenuMenuItem_Settings_Channels.Header = "Zender en video kanalen niet beschikbaar (geen Hauppauge)"
                ribbonApplicationMenuMenuItem_Settings_Video_Picture.IsEnabled = False
                ribbonApplicationMenuMenuItem_Settings_Video_Picture.Header = "Beeldinstellingen niet beschikbaar (geen Hauppauge)"
                ribbonApplicationMenuMenuItem_Settings_Video_Status.IsEnabled = False
                ribbonApplicationMenuMenuItem_Settings_Video_Status.Header = "Status videoverbinding niet beschikbaar (geen Hauppauge)"
            End If
        Catch
            ' Any exception in the TV block, including from StartLiveTV or the channel indexing,
            ' ends here. The TV tab is hidden and the video settings menu items are disabled with
            ' explanatory headers.
            m_bServiceFactoryIsPresent = False
            channelIndex = -1

            'tab 'Camera'
            Tab_TV.Visibility = Visibility.Hidden

            '#MenuToolbar
            ribbonApplicationMenuMenuItem_Settings_Channels.IsEnabled = False
            ribbonApplicationMenuMenuItem_Settings_Channels.Header = "Zender en video kanalen niet beschikbaar (geen Hauppauge)"
            ribbonApplicationMenuMenuItem_Settings_Video_Picture.IsEnabled = False
            ribbonApplicationMenuMenuItem_Settings_Video_Picture.Header = "Beeldinstellingen niet beschikbaar (geen Hauppauge)"
            ribbonApplicationMenuMenuItem_Settings_Video_Status.IsEnabled = False
            ribbonApplicationMenuMenuItem_Settings_Video_Status.Header = "Status videoverbinding niet beschikbaar (geen Hauppauge)"
        Finally
            ' Runs on every path, including the early Exit Sub. The status-bar icon and text come
            ' only from m_bServiceFactoryIsPresent, e.g. False gives the "tv_" image and "niet
            ' beschikbaar".
            If m_bServiceFactoryIsPresent = True Then
                imgStatusbar_LogIn_Lock.Source = New BitmapImage(New Uri("Images/" + "video_camera_" + m_strSmallImageSource + ".png", UriKind.Relative))
                lblStatusbar_LogIn_Status.Content = "Hauppauge beschikbaar"
            Else    'empty software based implementation of video
                imgStatusbar_LogIn_Lock.Source = New BitmapImage(New Uri("Images/" + "tv_" + m_strSmallImageSource + ".png", UriKind.Relative))
                lblStatusbar_LogIn_Status.Content = "Hauppauge niet beschikbaar"
            End If

            lblStatusbar_CurrentStatus.Content = "Gereed"
            lblStatusbar_CurrentStatus.Visibility = Visibility.Visible

            ' Cleared before SetEnabled and TabSelectionChanged, so those run with loading
            ' finished.
            m_bIsLoading = False
            'laden is compleet

            SetEnabled()
            TabSelectionChanged()

            My.Application.CloseSplash()
        End Try

        'dat het form ook topmost is of niet_Click is bekend
        Try
            ' Bringing the window forward is best effort. Any exception is ignored.
            Activate()
            Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            ' Only tab index 1 has work on resize, and only while live TV is the visible source.
            ' The WinTV picture is told to fit the new host size after the host is made visible,
            ' except while paused, when the pause image is shown instead.
            Select Case TabSource.SelectedIndex
                Case TabNames.TabName_Photo

                Case TabNames.TabName_TV
                    ' Needs both a running live TV object and the visible flag set at start-up.
                    ' Otherwise only imgImage is hidden.
                    If liveTVServices_TV IsNot Nothing And m_bHauppauge_IsVisible Then
                        If m_bHauppauge_IsPaused = True Then
                            imgPause.Visibility = Visibility.Hidden
                            imgPause.Visibility = Visibility.Visible
                        Else
                            WindowsFormsHost_TV.Visibility = Visibility.Visible  '->Hauppauge
                            pictureBox_TV.Visible = True
                            liveTVServices_TV.WindowResized()
                        End If
                    End If

                    ' On the TV tab the still image is hidden on every resize, whether or not live
                    ' TV is running.
                    imgImage.Visibility = Visibility.Hidden
                Case Else
            End Select

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stops live TV and closes the media element, setting the field to Nothing and the flag to
    ''' False so that later repeats in OnClosing and MainWindow_Closed do nothing. Errors are
    ''' ignored so that closing is never blocked.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            If liveTVServices_TV IsNot Nothing Then
                liveTVServices_TV.Stop()
                liveTVServices_TV = Nothing
            End If
        Catch ex As Exception
        End Try

        Try
            If m_bMediaElement_IsPlaying = True Then
                VideoMediaElement.Close()
                m_bMediaElement_IsPlaying = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed   'na CLOSING

        Try
            ' CreateSubKey opens the key, or creates it when it does not exist yet. All settings
            ' below go under this one key.
            Dim regkey As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(m_strRegistryPath + "FormHauppauge")

            If Not regkey Is Nothing Then
                ' Nothing about geometry is saved while minimized. The remaining settings are
                ' still written.
                If Not Me.WindowState = System.Windows.WindowState.Minimized Then
                    If Me.WindowState = System.Windows.WindowState.Normal Then
                        regkey.SetValue("IsMaximized", False)
                        regkey.SetValue("Left", Me.Left)
                        regkey.SetValue("Top", Me.Top)
                        regkey.SetValue("Width", Me.Width)
                        regkey.SetValue("Height", Me.Height)
                    ElseIf Me.WindowState = System.Windows.WindowState.Maximized Then
                        ' A maximized window is saved 180 units inset on each side with
                        ' IsMaximized True. For example, Left 0 and Width 1920 are stored as 180
                        ' and 1560.
                        regkey.SetValue("Left", Me.Left + 180)
                        regkey.SetValue("Top", Me.Top + 180)
                        regkey.SetValue("Width", Me.Width - 360)
                        regkey.SetValue("Height", Me.Height - 360)
                        regkey.SetValue("IsMaximized", True)
                    End If
                End If

                'Always On Top
                regkey.SetValue("AlwaysOnTop", checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked)

                'Volume
                regkey.SetValue("IsMute", checkbox_RibbonTab_Start_Audio_Mute.IsChecked)

                'Last search path
                regkey.SetValue("LastSearchPath", Me.m_strLastSearchPath)
                regkey.SetValue("LastVideoPath", Me.m_strLastVideoPath)
                'Last combobox_RibbonTab_Start_Channels
                If combobox_RibbonTab_Start_VideoSource_Channels.SelectedItem IsNot Nothing Then
                    ' The combo holds strings, so ToString returns the "number - name" text that
                    ' MainWindow_Loaded compares against m_strLastChannel.
                    regkey.SetValue("LastChannel", combobox_RibbonTab_Start_VideoSource_Channels.SelectedItem.ToString())
                End If
                'Last Tab
                If TabSource.SelectedIndex >= 0 Then
                    ' Saved as a string. MainWindow_Loaded compares m_strLastTab with "1" to
                    ' decide whether live TV starts.
                    regkey.SetValue("LastTab", TabSource.SelectedIndex.ToString)
                End If

                'Volume
                regkey.SetValue("Volume", CInt(slider_RibbonTab_Start_Audio.Value))
                regkey.Close()
            End If
        Catch
            ' Any registry failure is reported, but the Finally still closes the other windows.
            Dim strError As String = "MainWindow_Closed: " + Err.Description
            MessageBox.Show(Me, strError, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Finally
            Try
                ' Tests the backing fields, so only a window that already exists is closed.
                If My.Windows.m_WindowAbout IsNot Nothing Then
                    My.Windows.WindowAbout.Close()
                End If
                If My.Windows.m_windowSettings IsNot Nothing Then
                    My.Windows.windowSettings.Close()
                End If
            Catch ex As Exception
                Dim strError As String = "MainWindow_Closed: windowAbout en windowWebSite windowSettings not closed?: " + Err.Description
                MessageBox.Show(Me, strError, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End Try
        End Try

        Try
            ' Normally already Nothing after OnClosing and MainWindow_Closing, so this runs only
            ' if those did not stop it.
            If liveTVServices_TV IsNot Nothing Then
                liveTVServices_TV.Stop()
                liveTVServices_TV = Nothing
            End If
        Catch ex As Exception
        End Try

        Try
            If PipeManager IsNot Nothing Then
                ' StopServer is called only when the server was created in MainWindow_Loaded.
                PipeManager.StopServer()
            End If

            If m_bMediaElement_IsPlaying = True Then
                VideoMediaElement.Close()
                m_bMediaElement_IsPlaying = False
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "DocumentCommand From Comandline"
    ''' <summary>
    ''' On success, stores the text after the closing parenthesis in m_strMyCommand and increments
    ''' m_iInstantiated. Example: "[x] (3) 12 15" keeps "12 15". An empty line or a missing "]"
    ''' shows the error and ends the process with End. A missing "(" only shows the error and
    ''' returns.
    ''' </summary>
    Friend Sub ParseMijnCommand(ByVal strMyCommand As String, ByVal bNextInstance As Boolean)
        Try
            ' Cleared first, so every early return leaves m_strMyCommand empty and m_iInstantiated
            ' unchanged.
            m_strMyCommand = String.Empty

            If bNextInstance = True Then
                Dim sTitle As String = CType(Application.Current.Resources("applicationTitle"), String)
                Dim strMsg As String = "De beeldcentrale is al geopend" + Environment.NewLine +
                                       Environment.NewLine +
                                       "Apart openen?"
                Dim iResult As MessageBoxResult = MessageBox.Show(Me, strMsg, sTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
                ' Answering No, the default button, ignores the command for a second instance.
                If iResult = MessageBoxResult.No Then
                    Return
                End If
            End If

            Dim strMsgError As String = "Geen geldige opstartregel vanuit MeldaVik." + Environment.NewLine +
                               Environment.NewLine +
                               CType(Application.Current.Resources("applicationTitle"), String) + " is alleen op te starten vanuit MeldaVik."
            If strMyCommand.Trim <> "" Then
                Dim i As Integer = strMyCommand.IndexOf("]")
                If i > -1 Then
                    ' Everything up to and including the first "]" is dropped. "[x] (3) 12 15"
                    ' becomes "(3) 12 15".
                    strMyCommand = Trim(strMyCommand.Substring(i + 1))
                Else
                    MessageBox.Show(Me, strMsgError, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                    End
                End If
                'patientID
                Dim strPatientID As String = String.Empty
                ' With "(" found, the text becomes "3) 12 15". If no ")" follows, that text is
                ' still stored as it stands.
                i = strMyCommand.IndexOf("(")
                If i > -1 Then
                    strMyCommand = Trim(strMyCommand.Substring(i + 1))
                    i = strMyCommand.IndexOf(")")
                    If i > -1 Then
                        ' The text before ")" must convert with CInt. Non-numeric text such as "a"
                        ' throws, and the Catch reports it without storing the command.
                        Dim fileIndex As Integer = CInt(strMyCommand.Substring(0, i).Trim)
                        strMyCommand = Trim(strMyCommand.Substring(i + 1))
                        If InStr(strMyCommand, "-decl") = 0 Then
                            strPatientID = strMyCommand
                            If strPatientID = "" Then
                                strPatientID = "0"
                            Else
                                strPatientID = strPatientID.Replace(" ", " Or Patient.Patient_ID = ")
                            End If
                        End If
                    End If
                Else
                    MessageBox.Show(Me, strMsgError, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                    ' Unlike the other two error paths, a missing "(" returns without ending the
                    ' process.
                    Exit Sub
                End If

                m_strMyCommand = strMyCommand
                m_iInstantiated += 1

            Else
                MessageBox.Show(Me, strMsgError, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                End
            End If
        Catch ex As Exception
            Dim strError As String = "ParseMijnCommand" + Environment.NewLine + Environment.NewLine
            strError += ex.Message
            MessageBox.Show(Me, strError, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub
#End Region

#Region "Ribbon"
    Private Sub RibbonWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Pulls the ribbon up by the quick access toolbar's height, e.g. ActualHeight 22 gives a
        ' top margin of -22. Hidden still reserves the toolbar's layout space, and the negative
        ' margin takes that space back.
        Dim height As Double = RibbonQuickAccessToolBar1.ActualHeight   'krijg de toolbar omhoog
        Dim y As New System.Windows.Thickness
        y.Top = -height
        y.Left = 0
        y.Right = 0
        y.Bottom = 0
        Ribbon.Margin = y

        RibbonQuickAccessToolBar1.Visibility = Visibility.Hidden
        Panel.SetZIndex(LayoutRoot, 0)

        SetToolBarButtonsSize()
        Ribbon.IsMinimized = False
        SetTooltipRibbonButtonExpand()
        Ribbon.Visibility = Visibility.Visible
        cmdExpand.Visibility = Visibility.Visible
        cmdHelp.Visibility = Visibility.Visible

        ' OverrideCursor applies to the whole application, so the arrow is shown until
        ' OverrideCursor is set again.
        Mouse.OverrideCursor = Cursors.Arrow
    End Sub

#End Region

#Region "OnClosing -  MediaElement_TV &  Hauppauge_TV"
    ''' <summary>
    ''' Stops live TV and closes the media element before MyBase.OnClosing raises the Closing event.
    ''' MainWindow_Closing then finds both already stopped.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        If liveTVServices_TV IsNot Nothing Then
            liveTVServices_TV.Stop()
            liveTVServices_TV = Nothing
        End If

        If m_bMediaElement_IsPlaying = True Then
            VideoMediaElement.Close()
            m_bMediaElement_IsPlaying = False
        End If

        MyBase.OnClosing(e)
    End Sub
#End Region
End Class
