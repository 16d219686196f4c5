' Manages the window's list of dropped pictures and videos. Files or bitmaps dropped onto the list
' are tested and appended to currentPictures. Picking an entry by click, mouse-up or touch shows
' it either as a still in imgImage or as paused video in VideoMediaElement; entries whose
' ListBoxPicture_URL_FullPath equals their Source_URL_FullPath are handled as pictures, the others
' as videos with a thumbnail. The press handlers record startPoint or touchPoint, the move
' handlers turn a long enough move into an outgoing file drag and set m_bIsDragging, and
' ListPictures_Drop uses that flag to ignore the window's own drag, while the up handlers clear
' both start values and the flag. The media flags m_bMediaElement_IsPlaying, IsPaused and
' IsVisible are shared by every display path.
Imports System.IO
Imports System.Runtime
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization

Imports System.Data 'DataSet en DataTable en ...
Imports System.Data.SqlClient
Imports System.Data.OleDb 'Access - Excel

Imports System.Windows.Media.Animation
Imports System.Windows 'NavigationCancelEventArgs
Imports System.Windows.Interop
Imports System.Windows.Controls 'KeyCode,...
Imports System.Windows.Input 'KeyEventArgs
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Imports System.Globalization 'invariant texts to numbers (in tempo critico)

Imports Microsoft.VisualBasic

Imports System.Windows.Threading
Imports QuadaLor.Anvil.CircularMenu
Imports System.Collections.ObjectModel
Imports Microsoft.Win32

Imports System.Printing
Imports System.Windows.Xps
Imports QuadaLor.Request
Imports DataModel
Imports WinTVPublic

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Accepts either a raw bitmap or a list of files and appends each usable one to
    ''' currentPictures. The last entry is then selected and shown, and the tab is switched to match
    ''' its kind. Any exception is reported in a message box and not rethrown.
    ''' </summary>
    Private Sub ListPictures_Drop(sender As Object, e As DragEventArgs)
        Try
            ' The flag is cleared by the first drop handler that sees it, which returns without
            ' adding the item and marks the drop handled, so the bubbling Drop adds nothing either.
            If (m_bIsDragging = True) Then
                m_bIsDragging = False
                e.Handled = True
                Exit Sub
            End If

            ' Finally compares the label against this same literal, so both copies of the text
            ' must stay identical for the done message to appear.
            Mouse.OverrideCursor = Cursors.Wait
            lblStatusbar_CurrentStatus.Content = "Kopiëren fotobestand..."

            ' Sleep Default Parameters 
            Dim droppedFiles() As String = Nothing
            Dim bFound As Boolean = False

            ' A drop that also carries text is not examined further, even when it holds a bitmap
            ' or files; only the status text and cursor change.
            If e.Data.GetDataPresent(DataFormats.StringFormat) = False Then
                If e.Data.GetDataPresent(DataFormats.Bitmap) Then
                    Dim droppedBitmap As BitmapSource = CType(e.Data.GetData(DataFormats.Bitmap, True), BitmapSource)
                    ' The bitmap is first written to disk as BMP so that this entry, like file
                    ' entries, refers to a path; both list paths are set to it, which later marks
                    ' it as a picture.
                    Dim strPath As String = GetTempPictureName(".bmp")

                    Using outputStream As New FileStream(strPath, FileMode.Create)
                        Dim bmpEncoder As New BmpBitmapEncoder()
                        bmpEncoder.Frames.Add(BitmapFrame.Create(droppedBitmap))
                        bmpEncoder.Save(outputStream)
                    End Using

                    ' Loading the saved file into imgImage is the test for a usable picture; any
                    ' exception leaves bIsPicture False and nothing is added.
                    Dim bIsPicture As Boolean = False
                    Try
                        imgImage.Source = New BitmapImage(New Uri(strPath))
                        bIsPicture = True
                    Catch ex As Exception
                        'Geen foto
                    End Try

                    If bIsPicture = True Then
                        'Is this an Image? If yes then load the picture
                        currentPictures.Add(New CurrentPicture With {.ListBoxPicture_URL_FullPath = strPath, .Source_URL_FullPath = strPath, .Type = "Foto", .CurrentImage = New BitmapImage(New Uri("Images/picturemanager_" & m_strLargeImageSource & ".png", UriKind.Relative))})
                        bFound = True
                    Else
                        lblStatusbar_CurrentStatus.Content = "Het bestand bevat geen afbeelding"
                    End If
                ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
                    droppedFiles = CType(e.Data.GetData(DataFormats.FileDrop), String())

                    ' Exit Sub still runs Finally, so cursor and status are restored, but the
                    ' startPoint reset after the Try block is not reached.
                    If droppedFiles Is Nothing Then
                        Dim msg As String = "Het bestandsformaat is niet geldig."
                        MessageBox.Show(Me, msg, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                        Exit Sub
                    Else
                        ' Each file is tried as a picture first and then as a video; one unusable
                        ' file only changes the status text and does not stop the rest.
                        For Each strPicturePath As String In droppedFiles
                            Dim bIsPicture As Boolean = False
                            Dim strType As String = "Foto"
                            Dim picImage As BitmapImage = Nothing

                            Try
                                imgImage.Source = New BitmapImage(New Uri(strPicturePath))
                                ' The list icon is created only after the picture loads, so a
                                ' failing file keeps picImage Nothing and falls through to the
                                ' video attempt.
                                picImage = New BitmapImage(New Uri("Images/picturemanager_" & m_strLargeImageSource & ".png", UriKind.Relative))

                                bIsPicture = True
                            Catch ex As Exception
                                'Geen foto
                            End Try

                            Dim strListBoxPicture_URL_FullPath As String = strPicturePath
                            If bIsPicture = False Then
                                Try
                                    ' For a non-picture the helper returns another path whose
                                    ' image is loaded as the thumbnail; if that succeeds, the
                                    ' entry becomes a video with the camera icon, and its
                                    ' differing paths are what later handlers test.
                                    strListBoxPicture_URL_FullPath = GetListBoxPicture_URL_FullPath(strPicturePath, 2, 1)
                                    imgImage.Source = New BitmapImage(New Uri(strListBoxPicture_URL_FullPath))

                                    strType = "Video"
                                    picImage = New BitmapImage(New Uri("Images/video_camera_" & m_strLargeImageSource & ".png", UriKind.Relative))

                                    bIsPicture = True
                                Catch ex As Exception
                                End Try
                            End If

                            If bIsPicture = True Then
                                'Is this an Image? If yes then load the picture
                                currentPictures.Add(New CurrentPicture With {.ListBoxPicture_URL_FullPath = strListBoxPicture_URL_FullPath, .Source_URL_FullPath = strPicturePath, .Type = strType, .CurrentImage = picImage})
                                bFound = True
                            Else
                                ' Later successes do not clear this text. Example: dropping a.jpg,
                                ' b.txt and c.jpg adds two entries and leaves this message, so
                                ' Finally does not replace it with the done text.
                                lblStatusbar_CurrentStatus.Content = "Het bestand bevat geen afbeelding"
                            End If
                        Next
                    End If
                End If
            End If

            If ((bFound = True) AndAlso (currentPictures.Count > 0)) Then
                With listCurrentPictures
                    .ItemsSource = currentPictures
                    .Items.Refresh()
                    .Visibility = Windows.Visibility.Visible
                    ' The newest entry is selected, so after a multi-file drop the last file that
                    ' loaded is the one shown.
                    .SelectedItem = currentPictures(currentPictures.Count - 1)
                    .IsSynchronizedWithCurrentItem = True
                    .BringIntoView()
                    .UpdateLayout()
                    .ScrollIntoView(.SelectedItem)

                    If (TabSource.SelectedIndex <> TabNames.TabName_Photo) Then
                        TabSource.SelectedIndex = TabNames.TabName_Photo
                    End If

                    Dim selectedPicture As CurrentPicture = CType(.SelectedItem, CurrentPicture)
                    If (Not selectedPicture Is Nothing) Then
                        ' Equal paths mean a picture: any playing video is paused and the photo
                        ' tab shown; otherwise the video path below runs.
                        If (selectedPicture.ListBoxPicture_URL_FullPath = selectedPicture.Source_URL_FullPath) Then
                            'Is dit een image-bestand?
                            If (m_bMediaElement_IsPlaying) Then
                                VideoMediaElement.Pause()
                            End If

                            imgImage.Source = New BitmapImage(New Uri(selectedPicture.ListBoxPicture_URL_FullPath))

                            If (TabSource.SelectedIndex <> TabNames.TabName_Photo) Then
                                TabSource.SelectedIndex = TabNames.TabName_Photo
                            End If
                        Else
                            m_bMediaElement_IsPlaying = True

                            If Not (liveTVServices_TV Is Nothing) Then
                                ' Live TV audio is muted and its host hidden, so only the dropped
                                ' video is seen and heard.
                                liveTVServices_TV.SetMute(True)
                            End If

                            WindowsFormsHost_TV.Visibility = Windows.Visibility.Hidden
                            pictureBox_TV.Visible = False
                            m_bHauppauge_IsVisible = False
                            labelSnapshot.Text = String.Empty

                            ' Manual LoadedBehavior lets the code drive the element only through
                            ' its own Play and Pause calls.
                            VideoMediaElement.LoadedBehavior = MediaState.Manual
                            VideoMediaElement.Source = New Uri(selectedPicture.Source_URL_FullPath, UriKind.RelativeOrAbsolute)
                            VideoMediaElement.ScrubbingEnabled = True
                            VideoMediaElement.IsMuted = m_bIsMute
                            ' The slider value is rounded to a whole number and scaled to the 0 to
                            ' 1 volume range; a slider at 62.4 gives 62 and a volume of 0.62.
                            VideoMediaElement.Volume = CType(slider_RibbonTab_Start_Audio.Value, Integer) / 100

                            VideoMediaElement.Visibility = Windows.Visibility.Visible
                            Tab_TV.Visibility = Windows.Visibility.Visible

                            ' Setting SelectedIndex to its current value raises no selection
                            ' change, so when the TV tab is already active TabSelectionChanged is
                            ' called directly for the same effect.
                            If (TabSource.SelectedIndex <> TabNames.TabName_TV) Then
                                TabSource.SelectedIndex = TabNames.TabName_TV
                            Else
                                TabSelectionChanged()
                            End If

                            m_bMediaElement_IsPaused = False
                            m_bMediaElement_IsPlaying = True
                            m_bMediaElement_IsVisible = True

                            ' Play followed at once by Pause opens the media and leaves it paused
                            ' at the start, ready for the position slider.
                            VideoMediaElement.Play()
                            VideoMediaElement.Pause()
                            VideoMediaElement.Visibility = Windows.Visibility.Visible

                            SetSlider_RibbonTab_Start_Position()
                        End If

                        imgImage.Visibility = Windows.Visibility.Visible
                        ' For a video the image area gets the thumbnail path, not the video file.
                        imgImage.Source = New BitmapImage(New Uri(selectedPicture.ListBoxPicture_URL_FullPath))
                    Else
                        imgImage.Visibility = Windows.Visibility.Hidden
                    End If

                    ' While this is True, the move handlers restore Topmost from the checkbox and
                    ' activate the window.
                    m_bHasBeenDropped = True
                    Me.Topmost = True
                End With
            End If

            e.Handled = True
        Catch ex As Exception
            Dim msg As String = ex.Message & Environment.NewLine & "ListPictures_Drop."
            MessageBox.Show(Me, msg, CType(Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Finally
            ' Only the untouched progress text becomes the done text; a no-image message set
            ' during the drop stays visible.
            If (lblStatusbar_CurrentStatus.Content.ToString = "Kopiëren fotobestand...") Then lblStatusbar_CurrentStatus.Content = "Kopiëren fotobestand... gereed"

            Mouse.OverrideCursor = Cursors.Arrow
        End Try

        ' A completed drop also clears the mouse start point, so the next move cannot start a drag
        ' without a new press.
        startPoint = Nothing
    End Sub

    ''' <summary>
    ''' Selects the list item the user released on, either directly or by climbing the visual tree
    ''' from a button inside the item template; only the button path switches to the photo tab.
    ''' </summary>
    Private Sub ListBoxItem_PreviewMouseUp(sender As Object, e As MouseButtonEventArgs)
        'Someone pressed the Preview of the ListBoxItem
        Try
            ' A direct ListBoxItem sender is just selected and focused, and the current tab is
            ' left as it is.
            If TypeOf sender Is ListBoxItem Then
                Dim lbi As ListBoxItem = CType(sender, ListBoxItem)
                lbi.IsSelected = True
                lbi.Focus()
            ElseIf TypeOf sender Is Button Then
                Dim bItem_IsSelected As Boolean = False
                Dim currentObject As Visual = TryCast(sender, Visual)

                If currentObject IsNot Nothing AndAlso TypeOf currentObject Is ListBox Then
                    bItem_IsSelected = True
                End If

                If (bItem_IsSelected = False) Then
                    ' The climb starts at the button's parent and stops at the first ListBoxItem
                    ' ancestor.
                    currentObject = TryCast(VisualTreeHelper.GetParent(sender), Visual)
                End If

                Dim iCounter As Int64 = 0
                While currentObject IsNot Nothing
                    If TypeOf currentObject Is ListBoxItem Then
                        Dim lbi As ListBoxItem = CType(currentObject, ListBoxItem)
                        lbi.IsSelected = True
                        lbi.Focus()
                        ' Handled stays False so the release keeps routing and the button itself
                        ' still receives it.
                        e.Handled = False

                        If (TabSource.SelectedIndex <> TabNames.TabName_Photo) Then
                            TabSource.SelectedIndex = TabNames.TabName_Photo
                        End If

                        Exit While
                    End If

                    ' Caps the climb: iCounter passes 100 only after 102 ancestors have been
                    ' inspected, so a deep tree ends the loop without a match.
                    If (iCounter > 100) Then
                        Exit While
                    End If

                    currentObject = TryCast(VisualTreeHelper.GetParent(currentObject), Visual)
                    iCounter += 1
                End While
            End If
        Catch ex As Exception
            MsgBox("Het listbox item kan niet worden geconverteerd." & Environment.NewLine & ex.Message, vbQuestion + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
        End Try

    End Sub

    ''' <summary>
    ''' Selects the touched item like the mouse-up handler and then displays it the same way
    ''' ListPictures_Click does; bFound records whether an item was selected, directly or through
    ''' the tree walk.
    ''' </summary>
    Private Sub ListBoxItem_PreviewTouchUp(sender As Object, e As TouchEventArgs)
        'Someone pressed the Preview of the ListBoxItem
        Try
            Dim bFound As Boolean = False

            If TypeOf sender Is ListBoxItem Then
                Dim lbi As ListBoxItem = CType(sender, ListBoxItem)
                lbi.IsSelected = True
                lbi.Focus()

                bFound = True

            ElseIf TypeOf sender Is Button Then
                Dim bItem_IsSelected As Boolean = False
                Dim currentObject As Visual = TryCast(sender, Visual)

                If currentObject IsNot Nothing AndAlso TypeOf currentObject Is ListBox Then
                    bItem_IsSelected = True
                End If

                If (bItem_IsSelected = False) Then
                    currentObject = TryCast(VisualTreeHelper.GetParent(sender), Visual)
                End If

                Dim iCounter As Int64 = 0
                While currentObject IsNot Nothing
                    If TypeOf currentObject Is ListBoxItem Then
                        Dim lbi As ListBoxItem = CType(currentObject, ListBoxItem)
                        lbi.IsSelected = True
                        lbi.Focus()
                        bFound = True
                        e.Handled = False

                        If (TabSource.SelectedIndex <> TabNames.TabName_Photo) Then
                            TabSource.SelectedIndex = TabNames.TabName_Photo
                        End If

                        Exit While
                    End If

                    If (iCounter > 100) Then
                        Exit While
                    End If

                    currentObject = TryCast(VisualTreeHelper.GetParent(currentObject), Visual)
                    iCounter += 1
                End While
            End If

            ' Display runs only when this handler selected an item and the list has a selection.
            If ((bFound = True) AndAlso (listCurrentPictures.SelectedIndex > -1) AndAlso (currentPictures.Count > 0)) Then
                Dim selectedPicture As CurrentPicture = CType(listCurrentPictures.SelectedItem, CurrentPicture)
                ' Both views are hidden first, so only the branch below decides which one becomes
                ' visible.
                imgImage.Visibility = Windows.Visibility.Hidden
                VideoMediaElement.Visibility = Windows.Visibility.Hidden
                m_bMediaElement_IsVisible = False

                If (Not selectedPicture Is Nothing) Then
                    If (selectedPicture.ListBoxPicture_URL_FullPath = selectedPicture.Source_URL_FullPath) Then
                        'Is dit een image-bestand?
                        If (m_bMediaElement_IsPlaying) Then
                            ' Switching to a picture marks the video paused and mutes it, so
                            ' coming back to the same video can resume at its position.
                            m_bMediaElement_IsPaused = True
                            VideoMediaElement.Pause()
                            VideoMediaElement.IsMuted = True
                        End If

                        If (TabSource.SelectedIndex <> TabNames.TabName_Photo) Then
                            TabSource.SelectedIndex = TabNames.TabName_Photo
                        End If
                    Else
                        m_bMediaElement_IsPlaying = True
                        m_bMediaElement_IsVisible = True

                        If Not (liveTVServices_TV Is Nothing) Then
                            liveTVServices_TV.SetMute(True)
                        End If

                        WindowsFormsHost_TV.Visibility = Windows.Visibility.Hidden
                        pictureBox_TV.Visible = False
                        m_bHauppauge_IsVisible = False
                        labelSnapshot.Text = String.Empty

                        VideoMediaElement.LoadedBehavior = MediaState.Manual
                        ' Not paused means a fresh load. When paused, the source is replaced only
                        ' for a different video, which clears the paused state; for the same video
                        ' the source and position stay and only the position text is refreshed.
                        If (m_bMediaElement_IsPaused = False) Then
                            VideoMediaElement.Source = New Uri(selectedPicture.Source_URL_FullPath, UriKind.RelativeOrAbsolute)
                        Else
                            If (VideoMediaElement.Source <> New Uri(selectedPicture.Source_URL_FullPath, UriKind.RelativeOrAbsolute)) Then
                                VideoMediaElement.Source = New Uri(selectedPicture.Source_URL_FullPath, UriKind.RelativeOrAbsolute)
                                m_bMediaElement_IsPaused = False
                            Else
                                ' Example: paused at slider 30 in a 120-second video, the text
                                ' reads "30/120 seconden".
                                txt_RibbonTab_Start_SnapShot_Duration.Text = (CType(slider_RibbonTab_Start_Position.Value, Integer)).ToString & "/" & VideoMediaElement.NaturalDuration.TimeSpan.TotalSeconds.ToString & " seconden"
                            End If
                        End If

                        VideoMediaElement.ScrubbingEnabled = True
                        VideoMediaElement.IsMuted = m_bIsMute
                        VideoMediaElement.Volume = CType(slider_RibbonTab_Start_Audio.Value, Integer) / 100

                        VideoMediaElement.Visibility = Windows.Visibility.Visible
                        Tab_TV.Visibility = Windows.Visibility.Visible

                        If (TabSource.SelectedIndex <> TabNames.TabName_TV) Then
                            TabSource.SelectedIndex = TabNames.TabName_TV
                        Else
                            TabSelectionChanged()
                        End If

                        ' Play, Pause and the slider update run only for a newly loaded source, so
                        ' a resumed video keeps its position.
                        If (m_bMediaElement_IsPaused = False) Then
                            VideoMediaElement.Play()
                            VideoMediaElement.Pause()

                            SetSlider_RibbonTab_Start_Position()
                        End If
                    End If

                    ' For videos this shows the thumbnail; for pictures it is the picture itself.
                    imgImage.Source = New BitmapImage(New Uri(selectedPicture.ListBoxPicture_URL_FullPath))
                    imgImage.Visibility = Windows.Visibility.Visible
                End If
            End If
        Catch ex As Exception
            MsgBox("Het listbox item kan niet worden geconverteerd." & Environment.NewLine & ex.Message, vbQuestion + MsgBoxStyle.MsgBoxSetForeground, "MeldaVik")
        End Try

    End Sub

    ''' <summary>
    ''' Same display logic as the touch handler, for a click on the list; it also marks the event
    ''' handled and calls SetEnabled after showing the entry. Exceptions are swallowed without a
    ''' message.
    ''' </summary>
    Private Sub ListPictures_Click(sender As Object, e As RoutedEventArgs)
        Try
            If (listCurrentPictures.SelectedIndex > -1) Then

                If (currentPictures.Count > 0) Then
                    Dim selectedPicture As CurrentPicture = CType(listCurrentPictures.SelectedItem, CurrentPicture)
                    imgImage.Visibility = Windows.Visibility.Hidden
                    VideoMediaElement.Visibility = Windows.Visibility.Hidden
                    m_bMediaElement_IsVisible = False

                    If (Not selectedPicture Is Nothing) Then
                        If (selectedPicture.ListBoxPicture_URL_FullPath = selectedPicture.Source_URL_FullPath) Then
                            'Is dit een image-bestand?
                            If (m_bMediaElement_IsPlaying) Then
                                m_bMediaElement_IsPaused = True
                                VideoMediaElement.Pause()
                                VideoMediaElement.IsMuted = True
                            End If

                            If (TabSource.SelectedIndex <> TabNames.TabName_Photo) Then
                                TabSource.SelectedIndex = TabNames.TabName_Photo
                            End If
                        Else
                            m_bMediaElement_IsPlaying = True
                            m_bMediaElement_IsVisible = True

                            If Not (liveTVServices_TV Is Nothing) Then
                                liveTVServices_TV.SetMute(True)
                            End If

                            WindowsFormsHost_TV.Visibility = Windows.Visibility.Hidden
                            pictureBox_TV.Visible = False
                            m_bHauppauge_IsVisible = False
                            labelSnapshot.Text = String.Empty

                            VideoMediaElement.LoadedBehavior = MediaState.Manual
                            If (m_bMediaElement_IsPaused = False) Then
                                VideoMediaElement.Source = New Uri(selectedPicture.Source_URL_FullPath, UriKind.RelativeOrAbsolute)
                            Else
                                If (VideoMediaElement.Source <> New Uri(selectedPicture.Source_URL_FullPath, UriKind.RelativeOrAbsolute)) Then
                                    VideoMediaElement.Source = New Uri(selectedPicture.Source_URL_FullPath, UriKind.RelativeOrAbsolute)
                                    m_bMediaElement_IsPaused = False
                                Else
                                    txt_RibbonTab_Start_SnapShot_Duration.Text = (CType(slider_RibbonTab_Start_Position.Value, Integer)).ToString & "/" & VideoMediaElement.NaturalDuration.TimeSpan.TotalSeconds.ToString & " seconden"
                                End If
                            End If

                            VideoMediaElement.ScrubbingEnabled = True
                            VideoMediaElement.IsMuted = m_bIsMute
                            VideoMediaElement.Volume = CType(slider_RibbonTab_Start_Audio.Value, Integer) / 100

                            VideoMediaElement.Visibility = Windows.Visibility.Visible
                            Tab_TV.Visibility = Windows.Visibility.Visible

                            If (TabSource.SelectedIndex <> TabNames.TabName_TV) Then
                                TabSource.SelectedIndex = TabNames.TabName_TV
                            Else
                                TabSelectionChanged()
                            End If

                            If (m_bMediaElement_IsPaused = False) Then
                                VideoMediaElement.Play()
                                VideoMediaElement.Pause()

                                SetSlider_RibbonTab_Start_Position()
                            End If
                        End If

                        imgImage.Source = New BitmapImage(New Uri(selectedPicture.ListBoxPicture_URL_FullPath))
                        imgImage.Visibility = Windows.Visibility.Visible

                        e.Handled = True

                        SetEnabled()
                    End If
                End If
            Else
                ' With nothing selected the click is left unhandled for other handlers.
                e.Handled = False
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Records where a mouse drag may start, measured relative to the window.
    ''' </summary>
    Private Sub ListCurrentPictures_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        startPoint = e.GetPosition(Nothing)
        ' X counts from the window's left edge in device-independent units; a press at X 140
        ' clears startPoint, so no drag can start from it.
        If (startPoint.X > 130) Then
            'We're hitting the verwijder-knop of de video/audio-knop
            startPoint = Nothing
        End If

        ' Each new press starts with the own-drag flag cleared.
        m_bIsDragging = False
        e.Handled = False
    End Sub

    ''' <summary>
    ''' Starts an outgoing file drag of the selected entry once the left button is held and the
    ''' pointer has moved further than the system's minimum drag distance from startPoint on either
    ''' axis.
    ''' </summary>
    Private Sub ListCurrentPictures_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        Try
            ' The flag is reset on every move, so it is True only while DoDragDrop below runs and
            ' until the next move or press.
            m_bIsDragging = False

            ' For a Point, Nothing is the default (0,0), so this test treats a start of (0,0) as
            ' no pending press; the handlers assign Nothing to cancel a drag.
            If (startPoint <> Nothing) Then
                Dim mousePos As Point = e.GetPosition(Nothing)
                ' Example: start (50,40) and pointer (50,47) give diff (0,-7); the drag starts if
                ' the system minimum vertical distance is below 7.
                Dim diff As Vector = startPoint - mousePos

                If e.LeftButton = MouseButtonState.Pressed AndAlso (System.Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance OrElse System.Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance) Then
                    ' Get the dragged ListBoxItem
                    Dim selectedPicture As CurrentPicture = CType(listCurrentPictures.SelectedItem, CurrentPicture)
                    ' Initialize the drag & drop operation

                    If (Not selectedPicture Is Nothing) Then
                        ' Set before DoDragDrop so that a drop back onto this window's own list is
                        ' recognised and ignored by ListPictures_Drop.
                        m_bIsDragging = True

                        Topmost = True

                        Dim dragData As DataObject = New DataObject

                        ' Set the drag data to a drag data type
                        ' FileDrop with a one-element array hands drop targets the file itself.
                        ' For a video this is the video file, not its thumbnail.
                        dragData.SetData(DataFormats.FileDrop, New String() {selectedPicture.Source_URL_FullPath})


                        ' The press position is kept in screen coordinates so the cursor can be
                        ' put back there after the drag.
                        cursorPosition = Me.PointToScreen(startPoint)

                        ' DoDragDrop blocks until the drag ends; if this window is the target, its
                        ' drop handler runs inside this call.
                        DragDrop.DoDragDrop(Me, dragData, DragDropEffects.Copy)

                        Try
                            ' The cursor is moved through the Windows Forms API, and any failure
                            ' to move it is ignored.
                            System.Windows.Forms.Cursor.Position = New System.Drawing.Point(CInt(cursorPosition.X), CInt(cursorPosition.Y))
                        Catch ex As Exception
                        End Try

                        ' Clearing the start stops further moves from starting another drag until
                        ' the next press.
                        startPoint = Nothing

                        m_bHasBeenDropped = True
                    End If
                End If
            End If
        Catch
        Finally
            Try
                If (m_bHasBeenDropped = True) Then
                    ' IsChecked.Value throws when the checkbox has no value; the inner Try keeps
                    ' that from escaping the move handler.
                    Me.Topmost = checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked.Value
                    Me.Activate()
                End If
            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Releasing the button ends any pending drag, so a plain click leaves no start point behind.
    ''' </summary>
    Private Sub ListCurrentPictures_MouseUp(sender As Object, e As MouseButtonEventArgs)
        startPoint = Nothing
        m_bIsDragging = False
    End Sub


    'Touch 
    Private Sub ListCurrentPictures_PreviewTouchDown(sender As Object, e As TouchEventArgs)
        ' TouchPoint is a reference type, so here Nothing really means no pending touch, unlike
        ' the mouse startPoint.
        touchPoint = e.GetTouchPoint(Nothing)

        ' Same 130-unit rule as for the mouse, applied to the left edge of the touch contact area.
        If (touchPoint.Bounds.Left > 130) Then
            'We're hitting the verwijder-knop of de video/audio-knop
            touchPoint = Nothing
        End If

        m_bIsDragging = False
        e.Handled = False
    End Sub

    ''' <summary>
    ''' Touch counterpart of the mouse move handler; with no button state to check, any move of the
    ''' contact past the minimum drag distance starts the drag.
    ''' </summary>
    Private Sub ListCurrentPictures_PreviewTouchMove(sender As Object, e As TouchEventArgs)
        Try
            m_bIsDragging = False

            If (Not touchPoint Is Nothing) Then
                Dim touchPointPos As TouchPoint = e.GetTouchPoint(Nothing)

                Dim diff As Vector
                ' The distance is taken between the top-left corners of the contact bounds;
                ' example: Left 60 then 52 gives diff.X 8.
                diff.X = touchPoint.Bounds.Left - touchPointPos.Bounds.Left
                diff.Y = touchPoint.Bounds.Top - touchPointPos.Bounds.Top

                If (System.Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance OrElse System.Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance) Then
                    ' Get the dragged ListBoxItem
                    Dim selectedPicture As CurrentPicture = CType(listCurrentPictures.SelectedItem, CurrentPicture)
                    ' Initialize the drag & drop operation
                    If (Not selectedPicture Is Nothing) Then
                        m_bIsDragging = True
                        Topmost = True
                        Dim dragData As DataObject = New DataObject

                        dragData.SetData(DataFormats.FileDrop, New String() {selectedPicture.Source_URL_FullPath})

                        ' The saved screen position is where the touch began, so the cursor
                        ' returns there after the drag.
                        cursorPosition = Me.PointToScreen(touchPoint.Position)
                        DragDrop.DoDragDrop(Me, dragData, DragDropEffects.Copy)

                        Try
                            System.Windows.Forms.Cursor.Position = New System.Drawing.Point(CInt(cursorPosition.X), CInt(cursorPosition.Y))
                        Catch ex As Exception
                        End Try

                        touchPoint = Nothing

                        m_bHasBeenDropped = True
                    End If
                End If
            End If
        Catch
        Finally
            Try
                If (m_bHasBeenDropped = True) Then
                    Me.Topmost = checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked.Value
                    Me.Activate()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Ends any pending touch drag, mirroring the mouse-up handler.
    ''' </summary>
    Private Sub ListCurrentPictures_TouchUp(sender As Object, e As TouchEventArgs)
        touchPoint = Nothing
        m_bIsDragging = False
    End Sub

End Class
