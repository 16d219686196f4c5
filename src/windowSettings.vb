' Lets the user pick a tuner board and signal source, runs a channel scan on that board and saves
' the found channels to it. Loading fills the device, tuning-type and country lists. Setting the
' first item of each list fires its selection handler, which sets the source list, the visible
' settings group, analogCountry and selectedTuningType that later steps use. Starting a scan
' builds a scanner for the chosen source and starts a one-second timer. Each tick of that timer
' pulls channels into CurrentChannels until the scanner reports completion or Stop is pressed, and
' OK saves each entry through the Channel kept in its Tag. A device's combo box index is used
' directly as the index into boards, so both lists must stay in the same order.
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports System.Windows.Forms.Integration.WindowsFormsHost
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Automation
Imports WinTVPublic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Collections.Generic

Partial Public Class windowSettings
    ' Dit venster dient om scannen naar TV-stations en opslaan van het resultaat
    Dim boards As List(Of TVServices.Core.Board)
    ''' <summary>
    ''' The scanner of the running scan. It is set when a scan starts and set back to Nothing by
    ''' Stop, by a tick that sees the scan finished, or before a new scan replaces it, so Nothing
    ''' means no scan is being polled.
    ''' </summary>
    Dim channelScanner As WinTVPublic.Scanner.ChannelScan
    ''' <summary>
    ''' Country value handed to the analog scanner. ComboBoxCountry_SelectionChanged fills it from
    ''' countryCodes, and it stays 0 until that handler has run.
    ''' </summary>
    Dim analogCountry As Integer
    ''' <summary>
    ''' Maps each country name shown in comboBoxCountry to the integer passed as analogCountry. The
    ''' combo items are its keys, so every selectable name has an entry.
    ''' </summary>
    Dim countryCodes As Dictionary(Of String, Integer)
    ''' <summary>
    ''' Tuning type for analog scans, set from comboBoxAnalogTuneType: the item 'Kabel' gives Cable
    ''' and any other item gives Air.
    ''' </summary>
    Dim selectedTuningType As WinTVPublic.AnalogTuningType
    ''' <summary>
    ''' DVB-S scanner created when the source 'DVB-S' is selected. ButtonStartScan_Click configures
    ''' its LNBs and then uses it as channelScanner, and any other source selection sets it back to
    ''' Nothing.
    ''' </summary>
    Dim scannerDVBS As WinTVPublic.Scanner.ChannelScanDVBS = Nothing
    ''' <summary>
    ''' Satellite names read from the first DVB-S scanner. While this is non-Nothing, later DVB-S
    ''' selections skip reloading the four satellite combo boxes.
    ''' </summary>
    Dim satelliteNames As List(Of String) = Nothing
    ''' <summary>
    ''' Channels shown in listViewChannels. Each entry's Tag holds the TVServices.Core.Channel it
    ''' was built from, which ButtonOK_Click casts back and saves.
    ''' </summary>
    Public Property CurrentChannels As ObservableCollection(Of ChannelInformation)
    ''' <summary>
    ''' Polling timer for a running scan. It is started together with the scanner and stopped
    ''' whenever the scanner is stopped.
    ''' </summary>
    Dim scanTimer As New DispatcherTimer

    ''' <summary>
    ''' Prepares the window. Setting SelectedIndex on a combo box raises its SelectionChanged
    ''' handler, so the device, tuning-type and country selections below also fill comboBoxSource,
    ''' selectedTuningType and analogCountry. An exception not caught by the inner Try ends the
    ''' setup at that point and is shown in a message box.
    ''' </summary>
    Private Sub ScanForm_Load(sender As Object, e As EventArgs) Handles Me.Loaded
        Try
            Dim sText As String = String.Empty
            sText = sText + "Kies een apparaat en een bron." : sText = sText + System.Environment.NewLine
            sText = sText + "Configureer elk detail, voorzover van toepassing." : sText = sText + System.Environment.NewLine
            sText = sText + "Kies dan 'Starten scannen'." : sText = sText + System.Environment.NewLine
            sText = sText + "Kies als bron 'Analoog' en vul daarna de waarden in het rechter scherm in." : sText = sText + System.Environment.NewLine
            sText = sText + "Gebruik WinTV voor sorteren en/of verwijderen van kanalen uit de lijst."
            textBox1.Text = sText

            lblStatusBarExtraText.Content = ""
            lblStatusBarAccesstext.Content = "Opstarten gereed"
            WaitingProgressBar.Visibility = Visibility.Hidden
            WaitingProgressBar.IsIndeterminate = False

            ' Created here, so it exists before any scan, external-input or OK handler clears or
            ' reads it.
            Me.CurrentChannels = New ObservableCollection(Of ChannelInformation)

            Me.labelScanStatusText.Content = "Scannen: resultaat"

            ' Toon de beschikbare WinTV-apparaten: mogelijke keuzes
            boards = WinTVPublic.ServiceFactory.GetInstance.GetBoards
            ' One combo item is added per board, present or not, so a combo index equals the index
            ' of the same board in boards. The other handlers rely on that when they call
            ' boards.Item(SelectedIndex).
            For Each board As TVServices.Core.Board In boards
                If board.Present Then
                    Me.comboBoxDevices.Items.Add(board.FriendlyName)
                Else
                    Me.comboBoxDevices.Items.Add("<Niet aanwezig> " & board.FriendlyName)
                End If
            Next
            ' Selecting the first device runs ComboBoxDevices_SelectionChanged, which fills the
            ' source list and enables or disables the scan buttons. With no boards nothing is
            ' selected, and those buttons keep their initial state.
            If Me.comboBoxDevices.Items.Count > 0 Then Me.comboBoxDevices.SelectedIndex = 0

            ' Toon het soort tuner: Kabel of antenne
            Me.comboBoxAnalogTuneType.Items.Clear()
            Me.comboBoxAnalogTuneType.Items.Add("Antenne")
            Me.comboBoxAnalogTuneType.Items.Add("Kabel")
            ' Index 0 is 'Antenne', so the handler sets selectedTuningType to Air.
            Me.comboBoxAnalogTuneType.SelectedIndex = 0

            ' “Me.comboBoxCountry.SelectedItem” is wat de gebruiker kiest in de keuzelijst “Land”.
            ' Zie welke landcodes er zijn.
            Me.comboBoxCountry.ItemsSource = countryCodes
            ' https://www.countrycallingcodes.com/country-calling-codes-by-code.php
            ' Deze lijst moet enigzins worden beperkt tot landen waar WinTV in werkt.
            ' Nederland voorop zetten.
            countryCodes = New Dictionary(Of String, Integer)
            ' Indexer assignment adds a key or overwrites an existing one, so a repeated name
            ' would keep only its last value instead of throwing.
            countryCodes("Nederland") = 31
            countryCodes("United States") = 1
            countryCodes("Canada") = 2
            countryCodes("South Africa") = 27
            countryCodes("Greece") = 30
            countryCodes("Belgium") = 32
            countryCodes("France") = 33
            countryCodes("Spain") = 34
            countryCodes("Hungary") = 36
            countryCodes("Portugal") = 351
            countryCodes("Ireland") = 353
            countryCodes("Finland") = 358
            countryCodes("Italy") = 39
            countryCodes("Romania") = 40
            countryCodes("Switzerland") = 41
            countryCodes("Czech Republic") = 420
            countryCodes("Austria") = 43
            countryCodes("United Kingdom") = 44
            countryCodes("Denmark") = 45
            countryCodes("Sweden") = 46
            countryCodes("Norway") = 47
            countryCodes("Poland") = 48
            countryCodes("Germany") = 49
            countryCodes("Israel") = 972
            countryCodes("Mexico") = 52
            countryCodes("Argentina") = 54
            countryCodes("Brazil") = 55
            countryCodes("Chile") = 56
            countryCodes("Australia") = 61
            countryCodes("Philippines") = 63
            countryCodes("New Zealand") = 64
            countryCodes("Singapore") = 65
            countryCodes("Thailand") = 66
            countryCodes("Russia") = 7
            countryCodes("Japan") = 81
            countryCodes("Korea") = 82
            countryCodes("Vietnam") = 84
            countryCodes("HongKong") = 852
            countryCodes("China") = 86
            countryCodes("Taiwan") = 886
            countryCodes("Turkey") = 90
            countryCodes("India") = 91
            countryCodes("Guatemala") = 502
            ' The combo items are the dictionary keys in enumeration order. The lookup in
            ' ComboBoxCountry_SelectionChanged depends on the item text matching a key exactly.
            For Each key As String In countryCodes.Keys
                comboBoxCountry.Items.Add(key)
            Next
            ' Toon eerste land = Nederland.
            Me.comboBoxCountry.SelectedIndex = 0

            ' The Tick handler is attached only here, once per window, and each start of the timer
            ' reuses it. The timer stays stopped until ButtonStartScan_Click starts a scanner, and
            ' with the one-second interval the list and status text refresh about once per second.
            Try
                AddHandler scanTimer.Tick, AddressOf DispatcherTimer_Tick
                scanTimer.Interval = New TimeSpan(0, 0, 1)
                scanTimer.Stop()
            Catch ex As Exception
                ' The step label tells this message apart from the one shown by the outer Catch.
                Dim message As String = ex.Message : message = message + System.Environment.NewLine
                message = message + "ScanForm_Load. Stap 1."
                MessageBox.Show(Me, message, CType(System.Windows.Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End Try

        Catch ex As Exception
            Dim message As String = ex.Message : message = message + System.Environment.NewLine
            message = message + "ScanForm_Load. Satp 2."
            MessageBox.Show(Me, message, CType(System.Windows.Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub
    ''' <summary>
    ''' Lets the dispatcher process its queued work, such as rendering status text or handling
    ''' clicks, before returning. A nested frame is pushed and ExitFrame is queued at Background
    ''' priority, so the frame ends only after pending work of higher priority has run. Handlers
    ''' such as ButtonStopScan_Click can therefore run inside this call, which is why callers
    ''' recheck shared fields afterwards.
    ''' </summary>
    Sub DoEvents()
        Try
            Dim myFrame As New DispatcherFrame()
            Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, New DispatcherOperationCallback(AddressOf ExitFrame), myFrame)
            Dispatcher.PushFrame(myFrame)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Ends the frame pushed by DoEvents by clearing Continue; the return value is not used.
    ''' </summary>
    Function ExitFrame(f As Object) As Object
        Try
            CType(f, DispatcherFrame).Continue = False
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Fills comboBoxSource with one entry per source type the selected board supports, in a fixed
    ''' order, and selects the first, which runs ComboBoxSource_SelectionChanged. Clearing the items
    ''' first also raises that handler with no selection, which only hides both settings groups. A
    ''' board that supports none leaves the source list empty.
    ''' </summary>
    Private Sub ComboBoxDevices_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles comboBoxDevices.SelectionChanged
        Try
            If Me.comboBoxDevices.Items.Count <= 0 Then Return
            Me.comboBoxSource.Items.Clear()
            Dim board As TVServices.Core.Board = boards.Item(comboBoxDevices.SelectedIndex)
            If board.SupportsDVBT Then Me.comboBoxSource.Items.Add("DVB-T")
            If board.SupportsDVBC Then Me.comboBoxSource.Items.Add("DVB-C")
            If board.SupportsDVBS Then Me.comboBoxSource.Items.Add("DVB-S")
            If board.SupportsATSC Then Me.comboBoxSource.Items.Add("ATSC")
            If board.SupportsQAM Then Me.comboBoxSource.Items.Add("QAM")
            If board.SupportsAnalogTuner Then Me.comboBoxSource.Items.Add("Analoog")
            If Me.comboBoxSource.Items.Count > 0 Then Me.comboBoxSource.SelectedIndex = 0
            ' Knoppen alleen actief als tuner aanwezig is bij gekozen apparaat:
            ' Daarop wordt ondm. ook gescand…
            Me.buttonStartScan.IsEnabled = board.Present()
            Me.buttonStopScan.IsEnabled = board.Present()
        Catch ex As Exception
            Dim sErr As String = ex.Message : sErr = sErr + System.Environment.NewLine
            sErr = sErr + "ComboBoxDevices_SelectionChanged."
            MessageBox.Show(Me, sErr, CType(System.Windows.Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub
    ''' <summary>
    ''' Derives selectedTuningType from the item text: only 'Kabel' maps to Cable, so 'Antenne' maps
    ''' to Air.
    ''' </summary>
    Private Sub ComboBoxAnalogTuneType_SelectionChanged(sender As Object, e As EventArgs) Handles comboBoxAnalogTuneType.SelectionChanged
        ' Bij deze keuzelijst: Van toepassing bij analoog.
        ' Kabel = 0; antenne = 1.
        If Me.comboBoxAnalogTuneType.SelectedItem.ToString = "Kabel" Then
            selectedTuningType = WinTVPublic.AnalogTuningType.Cable
        Else
            selectedTuningType = WinTVPublic.AnalogTuningType.Air
        End If
    End Sub
    ''' <summary>
    ''' Derives analogCountry for analog scans. A blank item name falls back to 31; otherwise the
    ''' value is looked up by name, so selecting 'Belgium' sets 32. A name missing from countryCodes
    ''' would make Item throw.
    ''' </summary>
    Private Sub ComboBoxCountry_SelectionChanged(sender As Object, e As EventArgs) Handles comboBoxCountry.SelectionChanged
        ' Bij deze keuzelijst: Van toepassing bij analoog.
        If Me.comboBoxCountry.SelectedItem.ToString.Trim = "" Then
            analogCountry = 31
            Return
        End If

        analogCountry = countryCodes.Item(comboBoxCountry.SelectedItem.ToString())

        'Waarden uitlezen van Dictionary, een key-value tuple, key is string waarde, value is een integer met nummers, tezamen een tuple.
        'Dictionary(Of TKey, TValue)
        '- TKey:  Type object to be used as the keys in the dictionary. 
        '- tValue:  Type object to be used as the values in the dictionary.
        'Dictionary(Of TKey, TValue)( dictionary )
        '+\- dictionary:  Dictionary that contains the keys and values to add to the new dictionary.

    End Sub
    ''' <summary>
    ''' Shows only the settings group for the chosen source. Both groups are hidden first; then
    ''' 'Analoog' shows the analog group and 'DVB-S' the DVB-S group. For DVB-S a scanner is created
    ''' for the selected board and kept in scannerDVBS, and on the first DVB-S selection the
    ''' satellite names fill all four dish combo boxes.
    ''' </summary>
    Private Sub ComboBoxSource_SelectionChanged(sender As Object, e As EventArgs) Handles comboBoxSource.SelectionChanged
        groupBoxAnalog.Visibility = Visibility.Hidden
        groupBoxDVBS.Visibility = Visibility.Hidden
        Try
            If Me.comboBoxDevices.Items.Count <= 0 Then Return
            ' Reached while comboBoxSource is being cleared or is empty, so both groups stay
            ' hidden.
            If Me.comboBoxSource.SelectedItem Is Nothing Then Return
            If Me.comboBoxSource.SelectedItem.ToString = "Analoog" Then groupBoxAnalog.Visibility = Visibility.Visible
            If Me.comboBoxSource.SelectedItem.ToString = "DVB-S" Then
                ' Voor het GUI.
                groupBoxDVBS.Visibility = Visibility.Visible

                Dim board As TVServices.Core.Board = boards.Item(comboBoxDevices.SelectedIndex)
                If board IsNot Nothing Then
                    scannerDVBS = ServiceFactory.GetInstance.GetChannelScannerDVBS(board)

                    ' Names are loaded once per window, so a later DVB-S selection on another
                    ' board keeps the first list.
                    If satelliteNames Is Nothing Then
                        satelliteNames = scannerDVBS.GetSatelliteNames
                        comboBoxSatNamesA.Items.Clear()
                        comboBoxSatNamesB.Items.Clear()
                        comboBoxSatNamesC.Items.Clear()
                        comboBoxSatNamesD.Items.Clear()
                        For i = 0 To satelliteNames.Count - 1
                            comboBoxSatNamesA.Items.Add(satelliteNames.Item(i))
                            comboBoxSatNamesB.Items.Add(satelliteNames.Item(i))
                            comboBoxSatNamesC.Items.Add(satelliteNames.Item(i))
                            comboBoxSatNamesD.Items.Add(satelliteNames.Item(i))
                        Next
                    End If
                End If
            Else
                ' Any other source drops the DVB-S scanner, so it exists only while DVB-S is the
                ' selected source.
                scannerDVBS = Nothing
            End If
        Catch ex As Exception
            Dim sErr As String = ex.Message : sErr = sErr + System.Environment.NewLine
            sErr = sErr + "ComboBoxSource_SelectionChanged."
            MessageBox.Show(Me, sErr, CType(System.Windows.Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a scan on the selected board and source. It clears the current results, shows the
    ''' busy progress bar and stops any previous scanner. It then builds a scanner matching the
    ''' source text, starts it together with the polling timer and locks the device and source
    ''' lists. Parse errors in the DVB-S fields are caught and shown before any scanner is started.
    ''' </summary>
    Private Sub ButtonStartScan_Click(sender As Object, e As RoutedEventArgs)
        ' https://msdn.microsoft.com/en-us/library/system.windows.forms.listview.aspx?cs-save-lang=1&cs-lang=vb#vb-code
        Try
            If Me.comboBoxDevices.Items.Count <= 0 Then Return
            ' The list is detached before clearing; DispatcherTimer_Tick binds it to
            ' CurrentChannels again when channels arrive.
            listViewChannels.ItemsSource = Nothing
            CurrentChannels.Clear()
            labelScanStatusText.Content = "Scannen gestart."
            lblStatusBarAccesstext.Content = "Scannen gestart. Druk op 'Stop scannen' om het scannen te stoppen"
            ' Each DoEvents lets the new status text and progress bar render before the scanner is
            ' created and started on this thread.
            DoEvents()
            WaitingProgressBar.Visibility = Visibility.Visible
            WaitingProgressBar.IsIndeterminate = True
            WaitingProgressBar.UpdateLayout()
            StatusBar.UpdateLayout()
            DoEvents()

            ' Verwijder oude scanner, wanneer aanwezig.
            If channelScanner IsNot Nothing Then
                ' An earlier scanner is stopped together with its timer before being replaced, so
                ' no tick polls it after it is discarded.
                scanTimer.Stop()
                channelScanner.Stop()
                channelScanner = Nothing
            End If
            Dim board As TVServices.Core.Board = boards.Item(comboBoxDevices.SelectedIndex)
            If board IsNot Nothing Then
                ' The source is compared through comboBoxSource.Text, the text of the selected
                ' item, against the same strings ComboBoxDevices_SelectionChanged adds.
                If Me.comboBoxSource.Text = "DVB-T" Then
                    channelScanner = WinTVPublic.ServiceFactory.GetInstance.GetChannelScannerDVBT(board)
                ElseIf Me.comboBoxSource.Text = "ATSC" Then
                    channelScanner = WinTVPublic.ServiceFactory.GetInstance.GetChannelScannerATSC(board, 2, 68)
                ElseIf Me.comboBoxSource.Text = "QAM" Then
                    channelScanner = WinTVPublic.ServiceFactory.GetInstance.GetChannelScannerQAM(board, 2, 158)
                ElseIf Me.comboBoxSource.Text = "DVB-S" Then
                    ' Tab-pagina DVB-S krijgt de huidige aandacht.

                    ' Wat betreft de LNB instelling. Gebruikelijke instellingen.
                    ' Asia District: 5150, 9750, 10600
                    ' Oceania District: 5150, 9750, 10600
                    ' Europe District: 5150, 9750, 10600
                    ' America District: 5150, 9750, 10600
                    ' KU-Band Linear: 10600, 9750, 10600
                    ' KU-Band Circular: 10750, 9750, 10750
                    ' C-Band Linear: 5150, 5950, 5950
                    ' C-Band Circular: 5150, 5750, 5750

                    If Me.radioButtonDiseqc10.IsChecked Then
                        ' Diseqc 1.0 uses all four dish slots, 0 to 3, each with its satellite
                        ' name and three integers from the A to D text boxes. Integer.Parse throws
                        ' on empty or non-numeric text, so any blank field stops the start and
                        ' shows the error. Configure_LNBs is called only after the per-slot setup.
                        scannerDVBS.Configure_LNB(0, comboBoxSatNamesA.Text, Integer.Parse(textBoxLOF1A.Text), Integer.Parse(textBoxLOFSwitchA.Text), Integer.Parse(textBoxLOF2A.Text), 1)
                        scannerDVBS.Configure_LNB(1, comboBoxSatNamesB.Text, Integer.Parse(textBoxLOF1B.Text), Integer.Parse(textBoxLOFSwitchB.Text), Integer.Parse(textBoxLOF2B.Text), 1)
                        scannerDVBS.Configure_LNB(2, comboBoxSatNamesC.Text, Integer.Parse(textBoxLOF1C.Text), Integer.Parse(textBoxLOFSwitchC.Text), Integer.Parse(textBoxLOF2C.Text), 1)
                        scannerDVBS.Configure_LNB(3, comboBoxSatNamesD.Text, Integer.Parse(textBoxLOF1D.Text), Integer.Parse(textBoxLOFSwitchD.Text), Integer.Parse(textBoxLOF2D.Text), 1)
                        scannerDVBS.Configure_LNBs(TVServices.Core.BoardSourceDVBS.DiseqcType.Diseqc10)
                    ElseIf Me.radioButtonDiseqcSimple.IsChecked Then
                        ' Simple A/B switching configures slots 0 and 1 only, matching the A and B
                        ' rows that RadioButtonDiseqcSimple_CheckedChanged leaves visible.
                        scannerDVBS.Configure_LNB(0, comboBoxSatNamesA.Text, Integer.Parse(textBoxLOF1A.Text), Integer.Parse(textBoxLOFSwitchA.Text), Integer.Parse(textBoxLOF2A.Text), 1)
                        scannerDVBS.Configure_LNB(1, comboBoxSatNamesB.Text, Integer.Parse(textBoxLOF1B.Text), Integer.Parse(textBoxLOFSwitchB.Text), Integer.Parse(textBoxLOF2B.Text), 1)
                        scannerDVBS.Configure_LNBs(TVServices.Core.BoardSourceDVBS.DiseqcType.Simple_A_B)
                    Else
                        ' Enkel dish.
                        scannerDVBS.Configure_LNB(0, comboBoxSatNamesA.Text, Integer.Parse(textBoxLOF1A.Text), Integer.Parse(textBoxLOFSwitchA.Text), Integer.Parse(textBoxLOF2A.Text), 1)
                        scannerDVBS.Configure_LNBs(TVServices.Core.BoardSourceDVBS.DiseqcType.None)
                    End If
                    ' The DVB-S scanner was created in ComboBoxSource_SelectionChanged; here it
                    ' only becomes the polled scanner.
                    channelScanner = scannerDVBS
                ElseIf Me.comboBoxSource.Text = "Analoog" Then
                    ' Uses analogCountry and selectedTuningType as set by the country and
                    ' tuning-type handlers.
                    channelScanner = WinTVPublic.ServiceFactory.GetInstance.GetChannelScannerAnalog(board, Me.analogCountry, selectedTuningType)
                Else
                    ' Reached for a listed source without a branch above, such as DVB-C on a board
                    ' that supports it. The lists and progress bar are put back to the idle state
                    ' and no scanner is started.
                    Dim message As String = "'" & Me.comboBoxSource.Text & "' scannen wordt (nog) niet ondersteund." : message = message + System.Environment.NewLine
                    message = message + "Ondersteuning is afhankelijk van Hauppauge en zal worden toegevoegd in de toekomst."
                    MessageBox.Show(Me, message, CType(System.Windows.Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                    comboBoxSource.IsEnabled = True
                    comboBoxDevices.IsEnabled = True
                    lblStatusBarAccesstext.Content = "Scannen gestopt. Kies een andere bron."
                    WaitingProgressBar.Visibility = Visibility.Hidden
                    WaitingProgressBar.IsIndeterminate = False
                    Return
                End If
                DoEvents()

                ' The timer starts only after Start, so the first tick, one second later, polls a
                ' running scanner.
                If channelScanner IsNot Nothing Then
                    channelScanner.Start()
                    scanTimer.Start()
                End If

                DoEvents()
                ' Locking the lists keeps the selected device index unchanged during the scan;
                ' ButtonOK_Click later uses that index to pick the board to save to.
                ' ButtonStopScan_Click unlocks the lists.
                comboBoxSource.IsEnabled = False
                comboBoxDevices.IsEnabled = False
            End If
        Catch ex As Exception
            Dim sErr As String = ex.Message : sErr = sErr + System.Environment.NewLine
            sErr = sErr + "ButtonStartScan_Click."
            MessageBox.Show(Me, sErr, CType(System.Windows.Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try
    End Sub

    ''' <summary>
    ''' Stops a running scan but keeps CurrentChannels, so OK can still save what was found, and
    ''' does nothing when no scanner is running. The timer is stopped before the scanner, so no tick
    ''' polls it once it is released.
    ''' </summary>
    Private Sub ButtonStopScan_Click(sender As Object, e As RoutedEventArgs)
        ' Alleen het zoekproces beëindigen; kanallijst nog wegschrijven.
        If Me.channelScanner Is Nothing Then Return
        scanTimer.Stop()
        Me.channelScanner.Stop()
        Me.channelScanner = Nothing
        Me.labelScanStatusText.Content = "Scannen gestopt. Druk op 'OK' om de kanalen op te slaan."
        lblStatusBarAccesstext.Content = "Scannen gestopt. Druk op 'Starten scannen' om het scannen te herhalen of op 'OK' om het resultaat op te slaan."
        WaitingProgressBar.Visibility = Visibility.Hidden
        WaitingProgressBar.IsIndeterminate = False
        ' Heractiveren combo-keuzelijsten:
        comboBoxSource.IsEnabled = True
        comboBoxDevices.IsEnabled = True
        WaitingProgressBar.IsIndeterminate = False
    End Sub

    ''' <summary>
    ''' Polls the running scan about once per second. It shows the scanner's status text and adds
    ''' each channel that CheckForChannels returns to CurrentChannels and the list. When the scanner
    ''' reports it is no longer scanning, it shows the final status, stops the timer and the scanner
    ''' and releases it.
    ''' </summary>
    Public Sub DispatcherTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        If Me.channelScanner Is Nothing Then Return
        DoEvents()
        ' Stop scannen may have run inside DoEvents and released the scanner.
        If Me.channelScanner Is Nothing Then Return

        ' De ListView wordt per seconde ververst met oplijsten huidige gevonden nieuwe kanalen.
        ' https://msdn.microsoft.com/en-us/library/windows/apps/windows.ui.xaml.controls.listview
        Me.labelScanStatusText.Content = channelScanner.GetStatusDescription()
        ' Each returned channel is wrapped with its name and description for display, and with its
        ' Channel object in Tag for saving later.
        Dim channels As List(Of TVServices.Core.Channel) = channelScanner.CheckForChannels()
        For Each channel In channels
            CurrentChannels.Add(New ChannelInformation With {.PreferredName = channel.PreferredName,
                                                             .Description = channel.Description,
                                                             .Tag = channel})
            ' The list is rebound and refreshed once per added channel; with no new channels it is
            ' left as it was.
            With Me.listViewChannels
                .ItemsSource = CurrentChannels
                .Items.Refresh() ' Update zichtbare kanaallijst
                .Visibility = Visibility.Visible
                .UpdateLayout()
                .BringIntoView()
            End With
        Next

        ' The final status depends on whether any channel was collected: three found channels give
        ' the text asking to press OK, and none gives 'Geen kanalen gevonden'. The status bar
        ' copies that label text.
        If Me.channelScanner.StillScanning = False Then
            If CurrentChannels IsNot Nothing Then
                If CurrentChannels.Count > 0 Then
                    Me.labelScanStatusText.Content = "Scannen gereed. Druk op 'OK' om de kanalen op te slaan."
                Else
                    Me.labelScanStatusText.Content = "Scannen gereed. Geen kanalen gevonden."
                End If
            Else
                Me.labelScanStatusText.Content = "Scannen gereed. Geen kanalen gevonden."
            End If
            lblStatusBarAccesstext.Content = labelScanStatusText.Content
            WaitingProgressBar.Visibility = Visibility.Hidden
            WaitingProgressBar.IsIndeterminate = False
            scanTimer.Stop()

            ' Releasing the scanner makes later ticks and ButtonStopScan_Click return at once.
            channelScanner.Stop()
            channelScanner = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Closes the window without saving CurrentChannels.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As Object, e As RoutedEventArgs)
        ' Sluiting venster
        Me.Close()
    End Sub

    ''' <summary>
    ''' Saves each collected channel to the board selected in comboBoxDevices by casting each
    ''' entry's Tag back to its Channel, then closes the window. A failing save ends the loop, so
    ''' the channels after it are not saved. The error is shown and the window still closes, because
    ''' Close sits in its own Try.
    ''' </summary>
    Private Sub ButtonOK_Click(sender As Object, e As RoutedEventArgs)
        Try
            If Me.comboBoxDevices.Items.Count <= 0 Then Return
            Dim board As TVServices.Core.Board = boards.Item(comboBoxDevices.SelectedIndex)
            For Each channel In CurrentChannels
                ' Save the channel
                CType(channel.Tag, TVServices.Core.Channel).Save(board)
            Next
        Catch ex As Exception
            Dim sErr As String = ex.Message : sErr = sErr + System.Environment.NewLine
            sErr = sErr + "ButtonOK_Click."
            MessageBox.Show(Me, sErr, CType(System.Windows.Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try

        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Replaces the list with two analog external-input channels, input 0 as Composite and input 1
    ''' as S-Video. They come from an analog scanner built for the selected board with the current
    ''' analogCountry and selectedTuningType. No scan runs and the timer is not used, so the
    ''' channels wait in CurrentChannels until ButtonOK_Click saves them. The Finally hides the
    ''' progress bar whether or not creation failed.
    ''' </summary>
    Private Sub ButtonCreateExternalInputs_Click(sender As Object, e As EventArgs)
        Try
            If Me.comboBoxDevices.Items.Count <= 0 Then Return
            Dim board As TVServices.Core.Board = boards.Item(comboBoxDevices.SelectedIndex)
            Dim analogscanner As WinTVPublic.Scanner.ChannelScanAnalog = WinTVPublic.ServiceFactory.GetInstance.GetChannelScannerAnalog(board, Me.analogCountry, Me.selectedTuningType)
            ' External input 0 (ExternalS1) - Composite
            ' External input 1 (ExternalS2) - S-Video
            Dim channel As TVServices.Core.Channel = analogscanner.CreateExternalInputChannel(0, "Composite", WinTVPublic.Scanner.ChannelScanAnalog.ExternalInput.Composite)
            Me.labelScanStatusText.Content = "Scannen gestart."
            lblStatusBarAccesstext.Content = "Scannen gestart."
            DoEvents()
            WaitingProgressBar.Visibility = Visibility.Visible
            WaitingProgressBar.IsIndeterminate = True
            WaitingProgressBar.UpdateLayout()
            StatusBar.UpdateLayout()
            ' Detached before clearing and bound again below, as in ButtonStartScan_Click.
            listViewChannels.ItemsSource = Nothing
            CurrentChannels.Clear()
            CurrentChannels.Add(New ChannelInformation With {.PreferredName = channel.PreferredName,
                                                             .Description = channel.Description,
                                                             .Tag = channel})
            ' External input 1 (ExternalS2) - s-video
            Dim channel_2 As TVServices.Core.Channel = analogscanner.CreateExternalInputChannel(1, "SVideo", WinTVPublic.Scanner.ChannelScanAnalog.ExternalInput.SVideo)
            CurrentChannels.Add(New ChannelInformation With {.PreferredName = channel_2.PreferredName,
                                                             .Description = channel_2.Description,
                                                             .Tag = channel_2})
            With Me.listViewChannels
                .ItemsSource = CurrentChannels
                .Items.Refresh() ' Update zichtbare kanaalselectielijst
                .Visibility = Visibility.Visible
                .BringIntoView()
                .UpdateLayout()
            End With
            If CurrentChannels.Count > 0 Then
                Me.labelScanStatusText.Content = "Scannen gereed. Druk op 'OK' om de kanalen op te slaan."
            Else
                Me.labelScanStatusText.Content = "Scannen gereed. Geen kanalen gevonden."
            End If
            lblStatusBarAccesstext.Content = "Scannen gereed."
        Catch ex As Exception
            Dim sErr As String = ex.Message : sErr = sErr + System.Environment.NewLine
            sErr = sErr + "ButtonCreateExternalInputs_Click."
            MessageBox.Show(Me, sErr, CType(System.Windows.Application.Current.Resources("applicationTitle"), String), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Finally
            WaitingProgressBar.Visibility = Visibility.Hidden
            WaitingProgressBar.IsIndeterminate = False
        End Try
    End Sub
    ' DVB-S scannen: procedure voor de verschillende satellietschotels.
    Private Sub ShowDVBSDetails_SatA(ByVal detailsVisibility As Visibility)
        ' Shows or hides the five controls of dish slot A: its label, satellite name and the three
        ' text boxes whose integers ButtonStartScan_Click passes to Configure_LNB.
        labelA.Visibility = detailsVisibility
        comboBoxSatNamesA.Visibility = detailsVisibility
        textBoxLOF1A.Visibility = detailsVisibility
        textBoxLOFSwitchA.Visibility = detailsVisibility
        textBoxLOF2A.Visibility = detailsVisibility
    End Sub
    ''' <summary>
    ''' Same as for slot A, for the slot B controls.
    ''' </summary>
    Private Sub ShowDVBSDetails_SatB(ByVal detailsVisibility As Visibility)
        labelB.Visibility = detailsVisibility
        comboBoxSatNamesB.Visibility = detailsVisibility
        textBoxLOF1B.Visibility = detailsVisibility
        textBoxLOFSwitchB.Visibility = detailsVisibility
        textBoxLOF2B.Visibility = detailsVisibility
    End Sub
    ''' <summary>
    ''' Same as for slot A, for the slot C controls.
    ''' </summary>
    Private Sub ShowDVBSDetails_SatC(ByVal detailsVisibility As Visibility)
        labelC.Visibility = detailsVisibility
        comboBoxSatNamesC.Visibility = detailsVisibility
        textBoxLOF1C.Visibility = detailsVisibility
        textBoxLOFSwitchC.Visibility = detailsVisibility
        textBoxLOF2C.Visibility = detailsVisibility
    End Sub
    ''' <summary>
    ''' Same as for slot A, for the slot D controls.
    ''' </summary>
    Private Sub ShowDVBSDetails_SatD(ByVal detailsVisibility As Visibility)
        labelD.Visibility = detailsVisibility
        comboBoxSatNamesD.Visibility = detailsVisibility
        textBoxLOF1D.Visibility = detailsVisibility
        textBoxLOFSwitchD.Visibility = detailsVisibility
        textBoxLOF2D.Visibility = detailsVisibility
    End Sub
    ''' <summary>
    ''' Single dish: only slot A is shown, matching the one Configure_LNB call ButtonStartScan_Click
    ''' makes when neither other option is checked. Each of these handlers acts only when its own
    ''' button is checked.
    ''' </summary>
    Private Sub RadioButtonDiseqcNone_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Me.radioButtonDiseqcNone.IsChecked Then
            ShowDVBSDetails_SatA(System.Windows.Visibility.Visible)
            ShowDVBSDetails_SatB(System.Windows.Visibility.Hidden)
            ShowDVBSDetails_SatC(System.Windows.Visibility.Hidden)
            ShowDVBSDetails_SatD(System.Windows.Visibility.Hidden)
        End If
    End Sub
    ''' <summary>
    ''' Two dishes: slots A and B are shown and C and D hidden, matching the two slots configured
    ''' for Simple A/B.
    ''' </summary>
    Private Sub RadioButtonDiseqcSimple_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Me.radioButtonDiseqcSimple.IsChecked Then
            ShowDVBSDetails_SatA(System.Windows.Visibility.Visible)
            ShowDVBSDetails_SatB(System.Windows.Visibility.Visible)
            ShowDVBSDetails_SatC(System.Windows.Visibility.Hidden)
            ShowDVBSDetails_SatD(System.Windows.Visibility.Hidden)
        End If
    End Sub
    ''' <summary>
    ''' Diseqc 1.0: all four slots are shown, matching the four Configure_LNB calls for this option.
    ''' </summary>
    Private Sub RadioButtonDiseqc10_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Me.radioButtonDiseqc10.IsChecked Then
            ShowDVBSDetails_SatA(System.Windows.Visibility.Visible)
            ShowDVBSDetails_SatB(System.Windows.Visibility.Visible)
            ShowDVBSDetails_SatC(System.Windows.Visibility.Visible)
            ShowDVBSDetails_SatD(System.Windows.Visibility.Visible)
        End If
    End Sub
End Class
