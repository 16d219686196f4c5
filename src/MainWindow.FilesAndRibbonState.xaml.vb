' Loads picture and video files into the window's list of current pictures, prints the displayed
' image, and keeps the ribbon buttons, tooltips and audio controls in step with whichever player
' is active. ShowPictureFile and ShowVideoFile each add a CurrentPicture to currentPictures,
' select the newest entry and switch TabSource to the photo or TV tab. The video path also sets up
' VideoMediaElement and hands off to SetSlider_RibbonTab_Start_Position, which sizes the position
' slider and starts playback. SetEnabled sets the ribbon from shared flags such as
' m_bMediaElement_IsVisible, m_bHauppauge_IsVisible, the paused and recording flags and
' m_bIsLoading, together with the channel combo box, and then calls SetAudioEnabled. Callers must
' therefore update those flags before calling SetEnabled.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports WinTVPublic
Imports QuadaLor.Request
Imports DataModel
Imports System.Windows.Controls.Ribbon
Imports System.Threading
Imports System.Windows.Markup

Partial Public Class MainWindow
    Inherits Window

#Region "Declare variables"

#End Region

#Region "Methods"

#Region "File load, print"
    ''' <summary>
    ''' Prints imgImage. The "Microsoft Print to PDF" queue writes a numbered PDF to My Documents
    ''' and opens it; any other queue receives the image element as it is laid out on screen. A
    ''' failed print is shown in a message.
    ''' </summary>
    Private Sub PrintPictureFile()
        ' Afbeelding afdrukken
        Try
            ' Maak een PrintDialog
            Dim dlgPrint As New PrintDialog

            ' Stel de standaard printerwachtrij in
            dlgPrint.PrintQueue = System.Printing.LocalPrintServer.GetDefaultPrintQueue

            ' Selecteer de printerinstellingen gebruikmakend van een dialoog
            If dlgPrint.ShowDialog() Then

                ' Is het om afdrukken van een PDF bestand?
                If dlgPrint.PrintQueue.FullName = "Microsoft Print to PDF" Then

                    ' The PDF branch does not print through the dialog. It builds a System.Drawing
                    ' PrintDocument so that the output can go to a file path chosen here.
                    Dim strPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
                    Dim strBasename As String = "MeldaVik - Beeldcentrale_"
                    Dim strExtension As String = ".pdf"

                    ' Numbers are tried from 1 upward, and the loop stops at the first name Dir
                    ' does not find. If numbers 1 and 2 already exist in My Documents, the loop
                    ' ends on number 3.
                    Dim strFileName As String = String.Empty
                    Dim iNumber As Integer = 0
                    Do
                        iNumber += 1
                        ' Str puts a leading space before a positive number, so Trim is needed to
                        ' keep the space out of the file name; for example, 3 becomes "3", not "
                        ' 3".
                        strFileName = strPath & "\" & strBasename & Trim(Str(iNumber)) & strExtension
                    Loop While Dir(strFileName) <> vbNullString
                    ' From here on, strBasename holds the full chosen path and no longer the base
                    ' name.
                    strBasename = strFileName

                    ' Eerst nakijken of de documentenfolder van de gebruiker wel bestaat
                    If System.IO.Directory.Exists(strPath) Then

                        ' Het PDF-bestand aanmaken als de gekozen bestandsnaam nog niet bestaat
                        If Not File.Exists(strBasename) Then

                            ' De afbeelding afdrukken naar een PDF-bestand
                            Dim pd As New System.Drawing.Printing.PrintDocument
                            ' The page content is drawn by the DocPrintPage handler, and
                            ' DocBeginPrint runs once before the first page. This method only
                            ' configures and starts the job.
                            AddHandler pd.PrintPage, AddressOf DocPrintPage
                            AddHandler pd.BeginPrint, AddressOf DocBeginPrint
                            pd.PrinterSettings.PrinterName = "Microsoft Print to PDF"
                            ' PrintToFile together with PrintFileName sends the driver output
                            ' straight to strBasename, so no save dialog is needed for the PDF.
                            pd.PrinterSettings.PrintFileName = strBasename
                            pd.PrinterSettings.PrintToFile = True
                            ' Orientation follows the aspect ratio of the image element on screen.
                            ' An 800 by 600 element gives 1.33 and prints landscape; a square or
                            ' taller element prints portrait. With an ActualHeight of 0, Double
                            ' division gives Infinity (landscape) or NaN (portrait).
                            If imgImage.ActualWidth / imgImage.ActualHeight > 1 Then
                                pd.DefaultPageSettings.Landscape = True
                            Else
                                pd.DefaultPageSettings.Landscape = False
                            End If
                            ' Print runs the job synchronously. The one-second pauses that follow
                            ' run on the UI thread, so the window does not respond during them.
                            ' Process.Start with a file path opens the file in the program
                            ' associated with .pdf.
                            pd.Print()

                            ' Wacht 1 sec
                            System.Threading.Thread.Sleep(1000)

                            ' Open het aangemaakte bestand
                            System.Diagnostics.Process.Start(strBasename)

                            ' Wacht 1 sec
                            System.Threading.Thread.Sleep(1000)
                        End If
                    End If

                Else
                    ' De afbeelding rechtstreeks afdrukken
                    dlgPrint.PrintVisual(imgImage, "MeldaVik Beeldcentrale")

                End If
            End If
        Catch ex As Exception
            ' The method name is added to the exception text so the message box shows which
            ' routine failed. The title comes from the applicationTitle application resource.
            Dim strError As String = ex.Message & Environment.NewLine & "PrintPictureFile."
            MessageBox.Show(Me, strError, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Opent het bestand in de Picture Manager, die moet worden geopend, nadat de Picture Manager een afbeelding is geselecteerd
    ''' </summary>
    ''' <param name="selectedFile"></param>
    Private Sub ShowPictureFile(selectedFile As String)
        ' Any exception in this method is caught without a message. The Finally block only
        ' replaces the copying status text, and only if nothing else has overwritten it, such as
        ' the "no image" text.
        Try
            ' Status van het kopiëren tonen
            lblStatusbar_CurrentStatus.Content = "Kopiëren fotobestand..."

            ' Nu kijken of dit een afbeelding is (eventueel tijdelijk openen om te testen), controleren of de foto is geweest
            Dim bPictureFile As Boolean = False
            ' A file counts as a picture only if it loads. New Uri throws on a relative path, and
            ' BitmapImage throws when it cannot load the file; either case leaves bPictureFile
            ' False. On success, imgImage already shows the file.
            Try
                ' New Uri accepts an absolute local path such as C:\folder\photo.jpg and turns it
                ' into a file URI.
                Dim listBoxPicture_ImageSource = New Uri(selectedFile)
                ' De afbeelding proberen te openen
                imgImage.Source = New BitmapImage(listBoxPicture_ImageSource)
                bPictureFile = True
            Catch ex As Exception
            End Try


            ' Voeg het bestand toe aan de lijst
            If bPictureFile Then
                ' For a picture, the thumbnail path and the source path are the same file.
                ' CurrentImage is only a type icon, picked by the size suffix in
                ' m_strLargeImageSource.
                currentPictures.Add(
                   New CurrentPicture With {
                           .ListBoxPicture_URL_FullPath = selectedFile,
                           .Source_URL_FullPath = selectedFile,
                           .Type = "Foto",
                           .CurrentImage = New BitmapImage(New Uri("Images/picturemanager_" + m_strLargeImageSource + ".png", UriKind.Relative))
                       }
               )

            Else
                ' Anders in de status bar doorgeven dat geprobeerde bestand een geheel ander bestandstype is.
                lblStatusbar_CurrentStatus.Content = "Het bestand bevat geen afbeelding"
            End If

            ' Als we foto's hebben, toon dan de laatste foto
            If currentPictures.Count > 0 Then
                ' This block also runs when the new file was rejected, as long as earlier entries
                ' exist. In that case the last earlier entry is selected and shown again.
                With listCurrentPictures
                    ' ItemsSource is assigned again and the items refreshed, so the list shows the
                    ' entry that was just added.
                    .ItemsSource = currentPictures
                    .Items.Refresh()

                    .Visibility = Windows.Visibility.Visible
                    ' The last item is the file added above, so the newest file is always the one
                    ' selected.
                    .SelectedItem = currentPictures(currentPictures.Count - 1)
                    .IsSynchronizedWithCurrentItem = True
                    .BringIntoView()
                    ' UpdateLayout runs before ScrollIntoView so the list has been measured with
                    ' the new item when it scrolls to it.
                    .UpdateLayout()
                    .ScrollIntoView(.SelectedItem)

                    ' Switching to the photo tab makes the displayed image visible to the user.
                    If TabSource.SelectedIndex <> TabNames.TabName_Photo Then TabSource.SelectedIndex = TabNames.TabName_Photo

                    Dim selectedPicture = CType(.SelectedItem, CurrentPicture)
                    If selectedPicture IsNot Nothing Then
                        imgImage.Visibility = Windows.Visibility.Visible
                        ' The image is loaded again from the selected entry, which is the same
                        ' path that was decoded above when the add succeeded.
                        imgImage.Source = New BitmapImage(New Uri(selectedPicture.ListBoxPicture_URL_FullPath))

                        ' Tabblad openen
                        If TabSource.SelectedIndex <> TabNames.TabName_Photo Then TabSource.SelectedIndex = TabNames.TabName_Photo

                    Else
                        ' Hidden rather than Collapsed keeps the image's layout space.
                        imgImage.Visibility = Windows.Visibility.Hidden
                    End If
                End With
            End If
        Catch ex As Exception
        Finally
            ' Voorkomen dat de status op "Kopiëren fotobestand..." blijft hangen
            If lblStatusbar_CurrentStatus.Content.ToString = "Kopiëren fotobestand..." Then lblStatusbar_CurrentStatus.Content = "Kopiëren fotobestand... gereed"
        End Try
    End Sub

    ''' <summary>
    ''' Opent het bestand in de Movie Manager, dit wordt gedaan nadat de Movie Manager de video geselecteerd
    ''' </summary>
    ''' <param name="selectedFile"></param>
    Private Sub ShowVideoFile(selectedFile As String)
        ' The wait cursor is set first. The Finally block restores the arrow and calls SetEnabled,
        ' so the ribbon reflects the player flags even when an exception stops the method early.
        Try
            ' Cursor naar een hourglass verandert, moeten we wachten tot de video eenmaal geladen is.
            Mouse.OverrideCursor = Cursors.Wait

            ' Nakijken of we een foto kunnen openen vanuit het videobestand
            Dim bVideoFile As Boolean = False
            ' The still image for the list comes from GetListBoxPicture_URL_FullPath. If that call
            ' throws, or its result cannot be loaded as an image from an absolute URI, the file is
            ' treated as not being a video.
            Dim videoListBoxPicture_ImageSource As String = String.Empty
            Try
                videoListBoxPicture_ImageSource = GetListBoxPicture_URL_FullPath(selectedFile, 2, 1)
                imgImage.Source = New BitmapImage(New Uri(videoListBoxPicture_ImageSource))
                bVideoFile = True
            Catch ex As Exception
            End Try

            ' Voeg het bestand toe aan de lijst
            If bVideoFile Then
                ' A video entry keeps the still-image path for display in
                ' ListBoxPicture_URL_FullPath and the video itself in Source_URL_FullPath.
                ' Playback below uses the source path.
                currentPictures.Add(
                   New CurrentPicture With {
                           .ListBoxPicture_URL_FullPath = videoListBoxPicture_ImageSource,
                           .Source_URL_FullPath = selectedFile,
                           .Type = "Video",
                           .CurrentImage = New BitmapImage(New Uri("Images/video_camera_" + m_strLargeImageSource + ".png", UriKind.Relative))
                       }
               )
            Else
                ' Anders in de status bar doorgeven dat geprobeerde bestand een geheel ander bestandstype is.
                lblStatusbar_CurrentStatus.Content = "Het bestand bevat geen afbeelding"
            End If

            ' Als we foto's hebben, toon dan de laatste foto
            If currentPictures.Count > 0 Then
                ' As with pictures, the last entry is selected. If the new file was rejected, that
                ' is an earlier entry, and it is loaded again into the player.
                With listCurrentPictures
                    .ItemsSource = currentPictures
                    .Items.Refresh()

                    .Visibility = Windows.Visibility.Visible
                    .SelectedItem = currentPictures(currentPictures.Count - 1)
                    .IsSynchronizedWithCurrentItem = True
                    .BringIntoView()
                    .UpdateLayout()
                    .ScrollIntoView(.SelectedItem)

                    Dim selectedPicture = CType(.SelectedItem, CurrentPicture)
                    If selectedPicture IsNot Nothing Then
                        ' These steps switch away from the live TV view: its sound is muted, its
                        ' host hidden, and m_bHauppauge_IsVisible cleared. SetEnabled and
                        ' SetAudioEnabled then treat VideoMediaElement as the active player.
                        If liveTVServices_TV IsNot Nothing Then Call liveTVServices_TV.SetMute(True)
                        WindowsFormsHost_TV.Visibility = Windows.Visibility.Hidden
                        pictureBox_TV.Visible = False
                        m_bHauppauge_IsVisible = False
                        imgPause.Visibility = Visibility.Hidden
                        labelSnapshot.Text = String.Empty

                        ' MediaElement only obeys Play and Pause calls when LoadedBehavior is
                        ' Manual. ScrubbingEnabled makes it show the frame at the new position
                        ' while it is paused.
                        VideoMediaElement.LoadedBehavior = MediaState.Manual
                        VideoMediaElement.Source = New Uri(selectedPicture.Source_URL_FullPath, UriKind.RelativeOrAbsolute)
                        VideoMediaElement.ScrubbingEnabled = True
                        VideoMediaElement.IsMuted = m_bIsMute
                        ' The slider value is rounded to a whole number before the division. With
                        ' "/" in VB the result is a Double, so a value of 40.6 becomes 41 and then
                        ' a volume of 0.41.
                        VideoMediaElement.Volume = CInt(slider_RibbonTab_Start_Audio.Value) / 100
                        Tab_TV.Visibility = Visibility.Visible
                        ' Tabblad openen
                        If TabSource.SelectedIndex <> TabNames.TabName_TV Then TabSource.SelectedIndex = TabNames.TabName_TV

                        ' These flags must be set before SetSlider_RibbonTab_Start_Position,
                        ' because that method calls SetEnabled, which reads them to choose the
                        ' media-player branch.
                        m_bMediaElement_IsPaused = False
                        m_bMediaElement_IsPlaying = True
                        m_bMediaElement_IsVisible = True
                        ' Play followed at once by Pause starts opening the source without letting
                        ' it run. SetSlider_RibbonTab_Start_Position then waits for the duration
                        ' and calls Play itself.
                        VideoMediaElement.Play()
                        VideoMediaElement.Pause()
                        VideoMediaElement.Visibility = Visibility.Visible
                        SetSlider_RibbonTab_Start_Position()
                        ' imgImage shows the still image of the video, taken from the entry's list
                        ' path.
                        imgImage.Source = New BitmapImage(New Uri(selectedPicture.ListBoxPicture_URL_FullPath))
                        imgImage.Visibility = Visibility.Visible
                    Else
                        imgImage.Visibility = Windows.Visibility.Hidden
                    End If
                End With
            End If
        Catch ex As Exception
        Finally
            ' Voorkomen dat de status op "Kopiëren videobestand..." blijft hangen
            If lblStatusbar_CurrentStatus.Content.ToString = "Kopiëren videobestand..." Then lblStatusbar_CurrentStatus.Content = "Kopiëren videobestand... gereed"

            ' Cursor niet meer als een wachtveld tonen
            Mouse.OverrideCursor = Cursors.Arrow
            ' SetEnabled here refreshes the ribbon even on the paths where the media element was
            ' not set up.
            SetEnabled()
        End Try
    End Sub
#End Region

#Region "SetRibbon"

    ''' <summary>
    ''' Shows the state of Ribbon.IsMinimized on cmdExpand. A minimized ribbon gets the minimize
    ''' images and an offer to expand; an expanded one gets the maximize images and an offer to
    ''' minimize. The image names are built from a prefix and the size suffix fields, for example
    ''' "minimize_" plus m_strSmallImageSource plus ".png". Errors are ignored, so a missing image
    ''' leaves the button partly updated.
    ''' </summary>
    Private Sub SetTooltipRibbonButtonExpand()
        Try
            With cmdExpand
                ' Uitvouwknop van het lint wijzigen
                If Ribbon.IsMinimized Then
                    .SmallImageSource = New BitmapImage(New Uri("Images/minimize_" + m_strSmallImageSource + ".png", UriKind.Relative))
                    .ToolTipImageSource = New BitmapImage(New Uri("Images/minimize_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
                    .ToolTipTitle = "Het lint uitvouwen (Ctrl + F1)"
                    .ToolTipDescription = "Het lint weergeven zodat het altijd Is uitgevouwen, ook als op een opdracht Is geklikt"
                Else
                    .SmallImageSource = New BitmapImage(New Uri("Images/maximize_" + m_strSmallImageSource + ".png", UriKind.Relative))
                    .ToolTipImageSource = New BitmapImage(New Uri("Images/maximize_" + m_strExtraSmallImageSource + ".png", UriKind.Relative))
                    .ToolTipTitle = "Het lint minimaliseren (Ctrl + F1)"
                    .ToolTipDescription = "Alleen de namen van de tabbladen weergeven op het lint"
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets the audio controls and the actual sound of the players from m_bIsMute and the volume
    ''' slider. The controls are live only on the TV tab while one of the players is visible. For
    ''' example, on the photo tab everything is muted and greyed, whatever m_bIsMute says.
    ''' </summary>
    Private Sub SetAudioEnabled()
        Try
            ' VB's And and Or evaluate both operands. The result is True only when the TV tab is
            ' selected and at least one player flag is set.
            If TabSource.SelectedIndex = TabNames.TabName_TV And (m_bMediaElement_IsVisible Or m_bHauppauge_IsVisible) Then

                If m_bIsMute Then
                    ' Volume op speaker_off zetten
                    image_RibbonTab_Start_Audio.Source = New BitmapImage(New Uri("Images/loudspeaker_off_" + m_strLargeImageSource + ".png", UriKind.Relative))
                    With RibbonTab_Start_Audio
                        .SmallImageSource = New BitmapImage(New Uri("Images/loudspeaker_off_" + m_strSmallImageSource + ".png", UriKind.Relative))
                        .LargeImageSource = New BitmapImage(New Uri("Images/loudspeaker_off_" + m_strLargeImageSource + ".png", UriKind.Relative))
                    End With
                    ' While muted, the slider is disabled, so the user cannot change the volume
                    ' until sound is turned back on.
                    slider_RibbonTab_Start_Audio.IsEnabled = False
                Else
                    ' Volume op speaker_on zetten
                    image_RibbonTab_Start_Audio.Source = New BitmapImage(New Uri("Images/loudspeaker_on_" + m_strLargeImageSource + ".png", UriKind.Relative))
                    With RibbonTab_Start_Audio
                        .SmallImageSource = New BitmapImage(New Uri("Images/loudspeaker_on_" + m_strSmallImageSource + ".png", UriKind.Relative))
                        .LargeImageSource = New BitmapImage(New Uri("Images/loudspeaker_on_" + m_strLargeImageSource + ".png", UriKind.Relative))
                    End With
                    slider_RibbonTab_Start_Audio.IsEnabled = True
                End If

                ' Geluid inschakelen
                If m_bMediaElement_IsVisible Then
                    ' When both player flags are set, the media element takes priority here.
                    ' SetEnabled clears m_bMediaElement_IsVisible in that case before calling this
                    ' method.
                    VideoMediaElement.IsMuted = m_bIsMute
                    VideoMediaElement.Volume = CInt(slider_RibbonTab_Start_Audio.Value) / 100
                ElseIf liveTVServices_TV IsNot Nothing And m_bHauppauge_IsVisible Then
                    liveTVServices_TV.SetMute(m_bIsMute)
                    ' The live TV service gets the slider's whole number from 0 to 100 directly,
                    ' while the media element gets the same value divided by 100.
                    liveTVServices_TV.SetVolume(CInt(slider_RibbonTab_Start_Audio.Value))
                End If
                ' Labels van de geluidsschuifknop instellen
                checkbox_RibbonTab_Start_Audio_Mute.IsEnabled = True
                ' The mute checkbox is enabled again only in this branch. After SetDisabled it
                ' stays disabled until the TV tab is active with a visible player.
                slider_RibbonTab_Start_Audio.IsEnabled = Not (m_bIsMute)
                checkbox_RibbonTab_Start_Audio_Mute.Foreground = Brushes.Black
                image_RibbonTab_Start_Audio.IsEnabled = True

            Else
                ' Geluid uitschakelen
                If m_bMediaElement_IsVisible Then
                    ' Silencing here does not change m_bIsMute, so the user's mute choice comes
                    ' back when the TV tab is shown again.
                    VideoMediaElement.IsMuted = True
                ElseIf m_bHauppauge_IsVisible Then
                    If liveTVServices_TV IsNot Nothing Then Call liveTVServices_TV.SetMute(True)
                End If
                ' Labels van de geluidsschuifknop instellen
                image_RibbonTab_Start_Audio.Source = New BitmapImage(New Uri("Images/loudspeaker_off_" + m_strLargeImageSource + ".png", UriKind.Relative))
                With RibbonTab_Start_Audio
                    .SmallImageSource = New BitmapImage(New Uri("Images/loudspeaker_off_" + m_strSmallImageSource + ".png", UriKind.Relative))
                    .LargeImageSource = New BitmapImage(New Uri("Images/loudspeaker_off_" + m_strLargeImageSource + ".png", UriKind.Relative))
                End With
                slider_RibbonTab_Start_Audio.IsEnabled = False
                ' The inactive branch only greys the mute checkbox and does not disable it; its
                ' IsEnabled keeps whatever an earlier call set.
                checkbox_RibbonTab_Start_Audio_Mute.Foreground = Brushes.DarkGray
                image_RibbonTab_Start_Audio.IsEnabled = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Deactiveren van alle knoppen bij het opstarten van de toepassing
    ''' </summary>
    Private Sub SetDisabled()
        ' Disables the channel, snapshot, playback, recording, audio and resolution controls. It
        ' does not change their visibility. SetEnabled enables them again from the player flags.
        Try
            ' Menu (Video bron) items
            'Row1
            button_RibbonTab_Start_VideoSource_Channel_Down.IsEnabled = False
            button_RibbonTab_Start_VideoSource_Channel_Up.IsEnabled = False
            combobox_RibbonTab_Start_VideoSource_Channels.IsEnabled = False

            'Row2
            button_RibbonTab_Start_SnapShot_SnapShot.IsEnabled = False
            button_RibbonTab_Start_VideoSource_Watch.IsEnabled = False

            'Row3
            button_RibbonTab_Start_SnapShot_Pause.IsEnabled = False
            button_RibbonTab_Start_SnapShot_Play.IsEnabled = False

            ' Menu (Mediaspeler) items
            'Row1
            button_RibbonTab_Start_VideoSource_Channel_Down.IsEnabled = False
            button_RibbonTab_Start_VideoSource_Channel_Up.IsEnabled = False

            'Row2
            button_RibbonTab_Start_Record_Record_Start.IsEnabled = False
            button_RibbonTab_Start_Record_Record_Stop.IsEnabled = False
            button_RibbonTab_Start_Record_OpenFile.IsEnabled = False

            ' Menu (Audio) items
            checkbox_RibbonTab_Start_Audio_Mute.IsEnabled = False
            slider_RibbonTab_Start_Audio.IsEnabled = False
            ' The text is greyed by hand because the checkbox's foreground is set explicitly
            ' elsewhere, and the disabled state alone does not change it.
            checkbox_RibbonTab_Start_Audio_Mute.Foreground = Brushes.DarkGray
            image_RibbonTab_Start_Audio.IsEnabled = False

            ' Menu (Bronselectie) items
            button_RibbonTab_Start_VideoSource_Resolution.IsEnabled = False
        Catch ex As Exception
        Finally
        End Try
    End Sub


#End Region

#Region "Start"
    ''' <summary>
    ''' Sets the position slider to the length of the loaded video, then starts playback. The loop
    ''' polls NaturalDuration up to 26 times, 100 ms apart, for about 2.6 seconds, and lets the
    ''' dispatcher run between polls so the media can finish opening.
    ''' </summary>
    Private Sub SetSlider_RibbonTab_Start_Position()
        ' m_bNoRecurrency is True only while this method sets the slider's Minimum, Maximum and
        ' Value. It is cleared before SetEnabled and playback.
        Try
            m_bNoRecurrency = True
            slider_RibbonTab_Start_Position.Minimum = 0

            Dim iCount As Int64 = 0
            ' The loop ends as soon as the media reports a duration, so a file that opens quickly
            ' waits only one or two passes.
            Do Until VideoMediaElement.NaturalDuration.HasTimeSpan Or iCount > 25
                DoEvents()
                Thread.Sleep(100)
                iCount += 1
            Loop
            If VideoMediaElement.NaturalDuration.HasTimeSpan Then
                ' A 90.5-second clip gives a Maximum of 90.5. With SmallChange at 1, each small
                ' step moves the slider one second.
                slider_RibbonTab_Start_Position.Maximum = VideoMediaElement.NaturalDuration.TimeSpan.TotalSeconds
            Else
                ' If no duration appeared within the wait, the slider still gets a range of 0 to
                ' 100.
                slider_RibbonTab_Start_Position.Maximum = 100
            End If
            slider_RibbonTab_Start_Position.Value = 0
            slider_RibbonTab_Start_Position.SmallChange = 1
            m_bNoRecurrency = False

            ' SetEnabled runs before Play, so the Row3 buttons already match the playing and
            ' paused flags the caller set.
            SetEnabled()
            VideoMediaElement.Play()
        Catch ex As Exception
        Finally
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Sets every ribbon control from the player flags in one of three exclusive branches: media
    ''' element visible; live TV service present and visible; or neither. It then calls
    ''' SetAudioEnabled. The Finally block counts every call toward resetting the status bar.
    ''' </summary>
    Private Sub SetEnabled()
        Try
            ' Nakijken of de mediaElement ook zichtbaar is op hetzelfde moment dat de hauppauge
            If m_bMediaElement_IsVisible And m_bHauppauge_IsVisible Then
                ' When both players claim to be visible, live TV wins, and the media element flag
                ' is cleared for this and later calls.
                m_bMediaElement_IsVisible = False
            End If

            ' Exit Sub inside the Try still runs the Finally block, so calls made during loading
            ' also advance the status counter.
            If m_bIsLoading Then Exit Sub

            ' Menu (Tabblad Start) items
            ' Menu (Bronselectie) items
            With button_RibbonTab_Start_VideoSource_Watch
                ' Watch depends on a channel being selected. The media-player branch below sets it
                ' True in every case.
                .IsEnabled = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex > -1
            End With

            ' Menu (Tabblad Start) items
            ' Row1, Station selectie bron TV
            If combobox_RibbonTab_Start_VideoSource_Channels.Items.Count > 1 Then
                With button_RibbonTab_Start_VideoSource_Channel_Down
                    .IsEnabled = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex > 0
                End With
                With button_RibbonTab_Start_VideoSource_Channel_Up
                    .IsEnabled = combobox_RibbonTab_Start_VideoSource_Channels.SelectedIndex < combobox_RibbonTab_Start_VideoSource_Channels.Items.Count
                End With
                combobox_RibbonTab_Start_VideoSource_Channels.IsEnabled = True
            Else
                With button_RibbonTab_Start_VideoSource_Channel_Down
                    .IsEnabled = False
                End With
                With button_RibbonTab_Start_VideoSource_Channel_Up
                    .IsEnabled = False
                End With
                combobox_RibbonTab_Start_VideoSource_Channels.IsEnabled = False
            End If


            ' MediaElement-speler
            If m_bMediaElement_IsVisible Then

                ' Menu (Tabblad Start) items
                ' Row2
                With button_RibbonTab_Start_SnapShot_SnapShot
                    ' With a file playing, snapshots are allowed but recording is not. Opening
                    ' another file and the video menu item stay blocked while live TV records.
                    .IsEnabled = True
                End With
                With button_RibbonTab_Start_Record_Record_Start
                    .IsEnabled = False
                End With
                With button_RibbonTab_Start_Record_Record_Stop
                    .IsEnabled = False
                End With
                With button_RibbonTab_Start_Record_OpenFile
                    .IsEnabled = Not (m_bHauppauge_IsRecording)
                End With

                ' Menu (Bestand) items
                With RibbonApplicationMenuMenuItem_Video
                    .IsEnabled = Not (m_bHauppauge_IsRecording)
                End With

                ' Menu (Bronselectie) items
                ' Row2
                If m_bMediaElement_IsPlaying Then
                    With button_RibbonTab_Start_VideoSource_Watch
                        .IsEnabled = True
                    End With
                    With button_RibbonTab_Start_Record_Record_Start
                        .IsEnabled = False
                    End With
                ElseIf liveTVServices_TV IsNot Nothing Then
                    With button_RibbonTab_Start_VideoSource_Watch
                        .IsEnabled = True
                    End With
                Else
                    With button_RibbonTab_Start_VideoSource_Watch
                        .IsEnabled = True
                    End With
                End If
                ' end Row2
                ' end Row1
                ' end Menu (Bronselectie) items

                With button_RibbonTab_Start_VideoSource_Resolution
                    .IsEnabled = True
                End With


                ' The four navigation buttons are made visible here, but only End and Step_Forward
                ' get an IsEnabled value below. Beginning and Step_Back keep whatever IsEnabled
                ' they had.
                With button_RibbonTab_Start_SnapShot_Beginning
                    .Visibility = Windows.Visibility.Visible
                End With
                With button_RibbonTab_Start_SnapShot_Step_Back
                    .Visibility = Windows.Visibility.Visible
                End With
                With button_RibbonTab_Start_SnapShot_Step_Forward
                    .Visibility = Windows.Visibility.Visible
                End With
                With button_RibbonTab_Start_SnapShot_End
                    .Visibility = Windows.Visibility.Visible
                End With

                ' Menu (Tabblad Start) items
                ' Positie-schuifknop
                With slider_RibbonTab_Start_Position
                    .Visibility = Windows.Visibility.Visible
                    .IsEnabled = True
                End With


                ' Menu (Tabblad Start) items
                ' Row3
                If m_bMediaElement_IsPlaying Then
                    ' snelknoppen (Cursor vorige, volgende en laatste)
                    With button_RibbonTab_Start_SnapShot_End
                        .IsEnabled = True
                    End With
                    With button_RibbonTab_Start_SnapShot_Step_Forward
                        .IsEnabled = True
                    End With
                    With button_RibbonTab_Start_SnapShot_Pause
                        ' Pause and Play are opposites. A paused file enables Play only; a running
                        ' one enables Pause only.
                        .IsEnabled = Not (m_bMediaElement_IsPaused)
                    End With
                    With button_RibbonTab_Start_SnapShot_Play
                        .IsEnabled = (m_bMediaElement_IsPaused)
                    End With
                Else
                    ' snelknoppen (Cursor, vorige, volgende en laatste)
                    With button_RibbonTab_Start_SnapShot_End
                        .IsEnabled = False
                    End With
                    With button_RibbonTab_Start_SnapShot_Step_Forward
                        .IsEnabled = False
                    End With
                    With button_RibbonTab_Start_SnapShot_Pause
                        .IsEnabled = False
                    End With
                    With button_RibbonTab_Start_SnapShot_Play
                        .IsEnabled = False
                    End With
                End If

                ' Hauppauge-speler
            ElseIf liveTVServices_TV IsNot Nothing And m_bHauppauge_IsVisible Then

                ' Menu (Tabblad Start) items
                ' Row3
                txt_RibbonTab_Start_SnapShot_Duration.Text = String.Empty
                ' The live TV branch clears m_bMediaElement_IsPlaying. If the media branch is
                ' later taken without the flag being set again, it disables its Row3 buttons.
                m_bMediaElement_IsPlaying = False
                ' snelknoppen (Cursor vorige, volgende en laatste)
                With button_RibbonTab_Start_SnapShot_Beginning
                    .Visibility = Windows.Visibility.Hidden
                End With

                With button_RibbonTab_Start_SnapShot_Step_Back
                    .Visibility = Windows.Visibility.Hidden
                End With
                With button_RibbonTab_Start_SnapShot_Step_Forward
                    .Visibility = Windows.Visibility.Hidden
                End With

                With button_RibbonTab_Start_SnapShot_End
                    .Visibility = Windows.Visibility.Hidden
                End With

                With slider_RibbonTab_Start_Position
                    .Visibility = Windows.Visibility.Hidden
                End With

                With slider_RibbonTab_Start_Position
                    .Visibility = Windows.Visibility.Hidden
                End With
                ' The recording label is visible only while live TV is recording.
                If m_bHauppauge_IsRecording Then
                    label_RibbonTab_Start_Record_Recording.Visibility = Windows.Visibility.Visible
                Else
                    label_RibbonTab_Start_Record_Recording.Visibility = Windows.Visibility.Hidden
                End If

                ' Menu (Tabblad Start) items
                ' Row2
                button_RibbonTab_Start_SnapShot_SnapShot.IsEnabled = True

                ' Row3
                button_RibbonTab_Start_SnapShot_Pause.IsEnabled = Not (m_bHauppauge_IsPaused)
                ' As with the media element, only one of Pause and Play is enabled, based on
                ' m_bHauppauge_IsPaused.
                button_RibbonTab_Start_SnapShot_Play.IsEnabled = (m_bHauppauge_IsPaused)

                ' Menu (Tabblad Start) items
                ' Row2
                button_RibbonTab_Start_Record_Record_Start.IsEnabled = Not (m_bHauppauge_IsRecording)
                ' Start and Stop are exclusive, so a recording can only be stopped once it has
                ' started. Opening a file and the video menu item stay blocked during a recording.
                button_RibbonTab_Start_Record_Record_Stop.IsEnabled = (m_bHauppauge_IsRecording)
                button_RibbonTab_Start_Record_OpenFile.IsEnabled = Not (m_bHauppauge_IsRecording)


                ' Menu (Bestand) items
                RibbonApplicationMenuMenuItem_Video.IsEnabled = Not (m_bHauppauge_IsRecording)

                ' Menu (Tabblad Start) items
                ' Row2
                button_RibbonTab_Start_VideoSource_Resolution.IsEnabled = True
            Else

                ' Menu (Tabblad Start) items
                ' Row3
                txt_RibbonTab_Start_SnapShot_Duration.Text = String.Empty

                ' snelknoppen (Cursor vorige, volgende en laatste)
                With button_RibbonTab_Start_SnapShot_Beginning
                    .Visibility = Windows.Visibility.Hidden
                End With
                With button_RibbonTab_Start_SnapShot_Step_Back
                    .Visibility = Windows.Visibility.Hidden
                End With
                With button_RibbonTab_Start_SnapShot_Step_Forward
                    .Visibility = Windows.Visibility.Hidden
                End With

                With button_RibbonTab_Start_SnapShot_End
                    .Visibility = Windows.Visibility.Hidden
                End With

                ' Menu (Tabblad Start) items
                ' Row2
                button_RibbonTab_Start_SnapShot_SnapShot.IsEnabled = False
                ' With no visible player, snapshot and pause are off. Play stays available only
                ' when something paused can be resumed.
                button_RibbonTab_Start_SnapShot_Pause.IsEnabled = False
                ' snelknoppen (Cursor, vorige, volgende en laatste)
                If liveTVServices_TV IsNot Nothing And m_bHauppauge_IsPaused Then
                    ' This holds even though the live TV view is hidden, as long as the service
                    ' exists and is paused.
                    button_RibbonTab_Start_SnapShot_Play.IsEnabled = True     ' Hauppauge is gepauzeerd
                ElseIf m_bMediaElement_IsPaused And m_bMediaElement_IsVisible Then
                    button_RibbonTab_Start_SnapShot_Play.IsEnabled = True     ' MediaElement is gepauzeerd
                Else
                    button_RibbonTab_Start_SnapShot_Play.IsEnabled = False
                End If
                With slider_RibbonTab_Start_Position
                    .Visibility = Windows.Visibility.Hidden
                End With
                With slider_RibbonTab_Start_Position
                    .Visibility = Windows.Visibility.Hidden
                End With
                ' The recording label is hidden here even if a recording flag is still set.
                label_RibbonTab_Start_Record_Recording.Visibility = Windows.Visibility.Hidden

                ' Menu (Tabblad Start) items
                ' Row2
                With button_RibbonTab_Start_VideoSource_Resolution
                    .IsEnabled = True
                End With
                With button_RibbonTab_Start_Record_Record_Start
                    .IsEnabled = False
                End With
                With button_RibbonTab_Start_Record_Record_Stop
                    .IsEnabled = False
                End With
                With button_RibbonTab_Start_Record_OpenFile
                    .IsEnabled = Not (m_bHauppauge_IsRecording)
                End With

                ' Menu (Bestand) items
                With RibbonApplicationMenuMenuItem_Video
                    ' The file menu item follows the same recording rule as in the other two
                    ' branches.
                    .IsEnabled = Not (m_bHauppauge_IsRecording)
                End With
            End If

            ' Menu (Tabblad Start) items
            ' SetAudioEnabled
            SetAudioEnabled()

        Catch ex As Exception
        Finally
            ' Statusbar (adhv statusbar teller) naar gereed terugplaatsen
            m_iStatusbarCounter += 1
            ' The status text goes back to "Gereed" after 26 calls since the last reset. For
            ' example, a counter of 25 becomes 26, passes the test, and is set back to 0.
            If m_iStatusbarCounter > 25 Then
                lblStatusbar_CurrentStatus.Content = "Gereed"
                m_iStatusbarCounter = 0
            End If
        End Try
    End Sub

#End Region

End Class
