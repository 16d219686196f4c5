' Resolves which database to use from per-user registry settings, restores the main window's saved
' layout and ribbon controls, reads a build number from the database and handles the ribbon
' application-menu commands. CurrentPath_Database assigns m_strRegistryPath, m_strConnection,
' m_bIsSQLServer, m_bIsProduction and m_strCurrentDatabaseNameAndDirectory. GetRegistrySettings
' builds its subkey paths from m_strRegistryPath, and GetCurrentVersionMeldaVik opens the shared
' connection with m_strConnection, so CurrentPath_Database has to run before both. The About and
' Open handlers clear Topmost while their dialogs run, then restore it from the always-on-top
' checkbox that GetRegistrySettings initialises. The help commands open the help file path that
' GetRegistrySettings verified, or a PDF under the application-data folder.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ' ------------------------------------------------------------------
    ' Diverse velden
    ' ------------------------------------------------------------------

    ' ------------------------------------------------------------------------------------------
    ' Geeft controle aan of dit een TEST- of een PRODUCTIE-omgeving is plus database-naam
    ' ------------------------------------------------------------------------------------------
    Friend Function CurrentPath_Database() As String

        Dim strDatabaseDirectory As String = String.Empty
        Dim strPathAndDatabaseName As String = String.Empty
        ' The path is reassigned on every call, and the other methods here build their subkey
        ' names from it.
        m_strRegistryPath = "Software\VB And VBA Program Settings\MeldaVik\"

        Try
            ' ----------------------------------------------------------------------------------------------------------------------
            ' Deze key bevat de naam en pad van de te gebruiken MeldaVik.mdb, MeldaVik.accdb of MeldaVikSQL.mdf-database
            If My.Computer.Registry.CurrentUser.CreateSubKey(m_strRegistryPath & "StartUp") IsNot Nothing Then

                ' CreateSubKey above opens the StartUp key, or creates it when it is absent. When
                ' the DatabaseNameAndDirectory value is missing, the Else branch falls back to the
                ' test Access database.
                If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "StartUp").GetValue("DatabaseNameAndDirectory") IsNot Nothing Then

                    ' The provider is chosen by substring. ".accdb" anywhere in the stored path
                    ' selects the ACE 12.0 provider, ".mdf" selects SQL Server through SQLOLEDB,
                    ' and anything else is opened as a Jet 4.0 .mdb file. Registry key names are
                    ' case-insensitive, so "Startup" and "StartUp" open the same key.
                    If InStr(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString, ".accdb") <> 0 Then
                        m_strConnection = "Provider=Microsoft.ACE.OLEDB.12.0;User Id=admin;Password=;Data Source=" & My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString
                    Else

                        If InStr(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString, ".mdf") <> 0 Then

                            ' These SQL Server values are read without a Nothing check. PoolParams
                            ' is appended verbatim after the catalog or password, so it must carry
                            ' its own leading ";" separator, for example ";Pooling=True".
                            Dim strSQLServer_DataSource As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_DataSource").ToString
                            Dim strSQLServer_InitialCatalog As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_InitialCatalog").ToString
                            Dim strSQLServer_UserID As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_UserId").ToString
                            Dim strSQLServer_PoolParams As String = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_PoolParams").ToString
                            Dim strSQLServer_Password As String = String.Empty

                            ' An empty user ID means Windows authentication, so no password is
                            ' needed. With a user ID, the stored password is used, or a fixed
                            ' fallback when the stored value is absent or empty.
                            If strSQLServer_UserID = "" Then
                                strSQLServer_Password = ""
                            Else
                                strSQLServer_Password = ""
                                If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "StartUp").GetValue("SQLServer_Password") IsNot Nothing Then
                                    strSQLServer_Password = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("SQLServer_Password").ToString
                                End If

                                If strSQLServer_Password = "" Then
                                    strSQLServer_Password = "<DEFAULT_SQLSERVER_PASSWORD>"
                                End If

                            End If

                            ' Example: data source "SRV\SQL", catalog "Meld", empty user ID and
                            ' PoolParams ";Pooling=True" give "Provider=SQLOLEDB;Data
                            ' Source=SRV\SQL;Integrated Security=SSPI;Initial
                            ' Catalog=Meld;Pooling=True".
                            If strSQLServer_UserID = "" Then
                                m_strConnection = "Provider=SQLOLEDB;Data Source=" & strSQLServer_DataSource & ";Integrated Security=SSPI;Initial Catalog=" & strSQLServer_InitialCatalog & strSQLServer_PoolParams
                            Else
                                m_strConnection = "Provider=SQLOLEDB;Data Source=" & strSQLServer_DataSource & ";Initial Catalog=" & strSQLServer_InitialCatalog & ";User Id=" & strSQLServer_UserID & ";Password=" & strSQLServer_Password & strSQLServer_PoolParams
                            End If

                            ' This is the only place in this function that sets the flag; the
                            ' Access branches leave it as it was.
                            m_bIsSQLServer = True

                        Else
                            m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;User Id=admin;Password=;Data Source=" & My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("DatabaseNameAndDirectory").ToString
                        End If

                    End If
                    ' For all three providers the raw registry value is kept, and it later decides
                    ' the environment and the returned folder.
                    strPathAndDatabaseName = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "StartUp").GetValue("DatabaseNameAndDirectory").ToString
                Else
                    ' The default database lives in a "Database Test" folder under the user's
                    ' roaming ApplicationData. Because that path contains "Test", the check below
                    ' marks this case as a test environment.
                    strPathAndDatabaseName = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MeldaVik\Database Test\MeldaVik.mdb"
                    m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;User Id=admin;Password=;Data Source=" & strPathAndDatabaseName
                End If
            Else
                ' This branch is reached only when CreateSubKey returns Nothing. After warning the
                ' user, it still sets up the same test-database default so startup can continue.
                Dim strMessage As String = "MeldaVik is op deze computer niet geïnstalleerd." & Environment.NewLine & Environment.NewLine & "Neem contact op met uw systeembeheerder om de installatie te beoordelen."
                MessageBox.Show(Me, strMessage, Application.Current.Resources("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                strPathAndDatabaseName = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MeldaVik\Database Test\MeldaVik.mdb"
                m_strConnection = "Provider=Microsoft.Jet.OLEDB.4.0;User Id=admin;Password=;Data Source=" & strPathAndDatabaseName
            End If

            ' ----------------------------------------------------------------------------------------------------------------------
            ' Hulp-module wordt op vele plaatsen gebruikt. Deze zetten de welke omgeving er aktief is en welke database is geopend
            m_strCurrentDatabaseNameAndDirectory = strPathAndDatabaseName

            ' For SQL Server the current database name points to MeldaVikSQL.ini in the same
            ' folder. Only the exact name "MeldaVikSQL.mdf" is replaced; other .mdf names stay as
            ' they are.
            If InStr(m_strCurrentDatabaseNameAndDirectory, "MeldaVikSQL.mdf") <> 0 Then
                m_strCurrentDatabaseNameAndDirectory = Replace(m_strCurrentDatabaseNameAndDirectory, "\MeldaVikSQL.mdf", "\MeldaVikSQL.ini")
            End If

            ' Als "Test" in Directory_Database voorkomt, dan is het het aktieve programma (productie) of (test)
            If InStr(strPathAndDatabaseName, "Test") <> 0 Then
                ' Geeft aan dat dit een ontwikkelings- of test-omgeving is
                m_bIsProduction = False

                ' "Test" is matched anywhere in the full path, so a folder such as "Database Test"
                ' marks a test environment. Each branch strips the file name and keeps the
                ' trailing backslash, e.g. "C:\Data\MeldaVik.mdb" becomes "C:\Data\".
                If InStr(strPathAndDatabaseName, "MeldaVik.mdb") <> 0 Then
                    strDatabaseDirectory = Replace(strPathAndDatabaseName, "\MeldaVik.mdb", "\")

                ElseIf InStr(strPathAndDatabaseName, "MeldaVik.accdb") <> 0 Then
                    strDatabaseDirectory = Replace(strPathAndDatabaseName, "\MeldaVik.accdb", "\")

                ElseIf InStr(strPathAndDatabaseName, "MeldaVikSQL.mdf") <> 0 Then
                    strDatabaseDirectory = Replace(strPathAndDatabaseName, "\MeldaVikSQL.mdf", "\")
                Else
                    ' When no known database file name appears in the path, the returned folder is
                    ' the default test folder, even though the connection may point somewhere
                    ' else.
                    strDatabaseDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MeldaVik\Database Test\"
                End If

            Else

                ' Dit is het geinstalleerde programma (productie)
                m_bIsProduction = True

                ' Production uses the same stripping as the test branch; only m_bIsProduction
                ' differs. Example: "D:\Centrale\MeldaVik.accdb" returns "D:\Centrale\" with
                ' m_bIsProduction True.
                If InStr(strPathAndDatabaseName, "MeldaVik.mdb") <> 0 Then
                    strDatabaseDirectory = Replace(strPathAndDatabaseName, "\MeldaVik.mdb", "\")

                ElseIf InStr(strPathAndDatabaseName, "MeldaVik.accdb") <> 0 Then
                    strDatabaseDirectory = Replace(strPathAndDatabaseName, "\MeldaVik.accdb", "\")

                ElseIf InStr(strPathAndDatabaseName, "MeldaVikSQL.mdf") <> 0 Then
                    strDatabaseDirectory = Replace(strPathAndDatabaseName, "\MeldaVikSQL.mdf", "\")

                Else
                    ' A production path with an unrecognised file name also returns the test
                    ' folder, while m_bIsProduction stays True.
                    strDatabaseDirectory = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MeldaVik\Database Test\"
                End If

            End If

        Catch ex As Exception
            ' After an exception the function returns whatever strDatabaseDirectory held at that point,
            ' which is String.Empty when the failure happened before the folder was derived.
            Dim strMessage = "CurrentPath_Database Fout: " & ex.Message
            ' Fields set before the exception, such as m_strConnection, keep the values they had
            ' reached.
            MessageBox.Show(Me, strMessage, Application.Current.Resources("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        End Try

        ' Geeft het (actieve) pad van de databases terug
        ' (kan zijn: ...Beeldcentrale\ of ...MeldaVik\Database Test)
        Return strDatabaseDirectory

    End Function

    ' ------------------------------------------------------------------
    ' Leest alle register-entries HKEY_CURRENT_USER die eens zijn opgeslagen
    ' ------------------------------------------------------------------
    Private Sub GetRegistrySettings()
        ' Saved values are read from the FormHauppauge subkey, starting with window geometry and
        ' flags, then the last paths, channel and tab, and finally the help file is located. Any
        ' exception, such as a non-numeric stored value failing CDbl, CBool or CInt, skips every
        ' later step and shows a single message.
        Try

            If My.Computer.Registry.CurrentUser.CreateSubKey(m_strRegistryPath & "FormHauppauge") IsNot Nothing Then

                ' A width or height of 0 means no saved size; the geometry block below runs only
                ' when both are positive. The volume starts at 25 when nothing is stored.
                Dim x As Double = 0
                Dim y As Double = 0
                Dim w As Double = 0
                Dim h As Double = 0
                Dim bIsAlwaysOnTop As Boolean = False
                Dim bIsMute As Boolean = False
                Dim iVolume As Integer = 25
                Dim specialFolder As Environment.SpecialFolder
                specialFolder = Environment.SpecialFolder.Desktop

                ' Haalt Mijn afbeeldingen en Mijn video's op
                specialFolder = Environment.SpecialFolder.MyPictures
                ' The search and video paths default to the user's Pictures and Videos folders,
                ' and are replaced only when the registry holds saved paths.
                m_strLastSearchPath = Environment.GetFolderPath(specialFolder)
                specialFolder = Environment.SpecialFolder.MyVideos
                m_strLastVideoPath = Environment.GetFolderPath(specialFolder)

                ' This handle is only tested for Nothing; each value below is read through a fresh
                ' OpenSubKey call.
                Dim regFormHauppauge As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(m_strRegistryPath & "FormHauppauge")

                ' Bepaalt of het formulier ge-maximaliseerd is getoond
                Dim bIsMaximized = False

                If regFormHauppauge IsNot Nothing Then
                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("IsMaximized") IsNot Nothing Then
                        ' Values are stored as text and converted back. CBool accepts "True" and
                        ' "False" as well as numeric text such as "0" or "1".
                        bIsMaximized = CBool(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("IsMaximized").ToString())
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("Left") IsNot Nothing Then
                        x = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("Left").ToString())
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("Top") IsNot Nothing Then
                        y = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("Top").ToString())
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("Width") IsNot Nothing Then
                        w = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("Width").ToString())
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("Height") IsNot Nothing Then
                        h = CDbl(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("Height").ToString())
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("AlwaysOnTop") IsNot Nothing Then
                        bIsAlwaysOnTop = CBool(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("AlwaysOnTop").ToString())
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("IsMute") IsNot Nothing Then
                        bIsMute = CBool(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("IsMute").ToString())
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("Volume") IsNot Nothing Then
                        ' A stored volume is taken as read here; it is checked against the
                        ' slider's range further down.
                        iVolume = CInt(My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("Volume").ToString())
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("LastSearchPath") IsNot Nothing Then
                        m_strLastSearchPath = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("LastSearchPath").ToString()
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("LastVideoPath") IsNot Nothing Then
                        m_strLastVideoPath = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("LastVideoPath").ToString()
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("LastChannel") IsNot Nothing Then
                        m_strLastChannel = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("LastChannel").ToString()
                    End If

                    If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("LastTab") IsNot Nothing Then
                        m_strLastTab = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "FormHauppauge").GetValue("LastTab").ToString()
                    End If

                End If

                ' De waarden van x, y, width en height uit de register geplaatst, dan bestaat uw Window op zijn laatste locatie en grootte
                If w > 0 And h > 0 Then
                    ' The saved placement is used only when the top-left corner lies within the
                    ' virtual screen that spans all monitors. Otherwise the window keeps its
                    ' current geometry.
                    Dim bLocationWindowIsOk As Boolean = False

                    If (x >= SystemParameters.VirtualScreenLeft And x <= SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft) _
                        AndAlso (y >= SystemParameters.VirtualScreenTop And y <= SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop) Then

                        ' Example: virtual screen left 0 and width 1920, x = 1500 and w = 800.
                        ' Since 2300 > 1920, w becomes 420. If the current Width is 1024, w
                        ' becomes 1024 and x becomes 896, so the window shifts left to fit.
                        If (x + w) > (SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft) Then
                            w = (SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft) - x

                            If w < Me.Width Then
                                w = Me.Width
                                x = (SystemParameters.VirtualScreenWidth + SystemParameters.VirtualScreenLeft) - w
                            End If
                        End If

                        ' Height is clipped in the same way as width, against the bottom edge of
                        ' the virtual screen.
                        If (y + h) > (SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop) Then
                            h = (SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop) - y

                            If h < Me.Height Then
                                h = Me.Height
                                y = (SystemParameters.VirtualScreenHeight + SystemParameters.VirtualScreenTop) - h
                            End If

                        End If

                        bLocationWindowIsOk = True
                    End If

                    If bLocationWindowIsOk = True Then
                        Me.Left = x
                        Me.Top = y
                        Me.Width = w
                        Me.Height = h
                    End If

                End If

                ' Bepaalt of het MainWindow ge-maximaliseerd is getoond
                If bIsMaximized Then
                    ' Both states are set explicitly, so a missing IsMaximized value gives a
                    ' normal window.
                    WindowState = WindowState.Maximized
                Else
                    WindowState = WindowState.Normal
                End If

                ' Bepaalt of het MainWindow "Altijd op de voorgrond" is ingeschakeld
                checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked = bIsAlwaysOnTop
                ' The checkbox and Topmost are kept equal. The About and Open handlers restore
                ' Topmost from this checkbox after their dialogs close.
                Me.Topmost = bIsAlwaysOnTop

                ' Bepaalt of het geluid van de (compiled) bestanden is ingeschakeld
                checkbox_RibbonTab_Start_Audio_Mute.IsChecked = bIsMute
                ' The mute checkbox and the m_bIsMute field start out equal to the stored flag.
                m_bIsMute = bIsMute

                ' Bepaalt de audio-sterkte
                If iVolume >= slider_RibbonTab_Start_Audio.Minimum And iVolume <= slider_RibbonTab_Start_Audio.Maximum Then
                    ' A stored volume outside the slider's range falls back to 25. For example,
                    ' with a range of 0 to 100, a stored 150 gives 25.
                    slider_RibbonTab_Start_Audio.Value = iVolume
                Else
                    slider_RibbonTab_Start_Audio.Value = 25
                End If

                ' -------------------------------------------------------------------------------------------------------
                ' Zet het pad van de help file
                Dim regSoftware As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath)
                ' The path stays empty when Exe_Directory is absent, so the existence check below
                ' then shows the not-found message.
                Dim strPathOfHelpFile As String = String.Empty

                If regSoftware IsNot Nothing Then
                    If My.Computer.Registry.CurrentUser.CreateSubKey(m_strRegistryPath & "Startup") IsNot Nothing Then
                        If My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("Exe_Directory") IsNot Nothing Then
                            ' Exe_Directory must end with a backslash, because the file name is
                            ' appended directly. Example: "C:\MeldaVik\" gives
                            ' "C:\MeldaVik\MeldaVikHelpDutch.chm".
                            strPathOfHelpFile = My.Computer.Registry.CurrentUser.OpenSubKey(m_strRegistryPath & "Startup").GetValue("Exe_Directory").ToString & "MeldaVikHelpDutch.chm"
                        End If
                    End If
                End If

                ' Dir returns the file's name only when it exists, so a non-empty result confirms
                ' the help file. Otherwise m_strPathHelpFile is left unchanged, and the help
                ' button does nothing while it is empty.
                If Dir(strPathOfHelpFile) <> "" Then
                    m_strPathHelpFile = strPathOfHelpFile
                Else
                    Dim strMessage = "Het pad van MeldaVik kan niet worden gevonden."
                    MessageBox.Show(Me, strMessage, Application.Current.Resources("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                End If

            Else
                ' This message appears only when CreateSubKey returned Nothing for the settings
                ' subkey.
                Dim strMessage = "Het register voor FormHauppauge is niet beschikbaar."
                MessageBox.Show(Me, strMessage, Application.Current.Resources("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End If

        Catch ex As Exception
            Dim strMessage As String = "Register niet (geheel) beschikbaar in 'GetRegistrySettings':" & Environment.NewLine & Environment.NewLine & ex.Message & Environment.NewLine & Environment.NewLine & "Raadpleeg de systeembeheerder of BelriRix."
            MessageBox.Show(Me, strMessage, Application.Current.Resources("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)

        End Try
    End Sub

    ' ------------------------------------------------------------------
    ' Haalt het versie-nummer van QuadaLor op in de database
    ' ------------------------------------------------------------------
    Private Function GetCurrentVersionMeldaVik() As Long
        ' Resetting to 0 means a failed or empty query returns 0. The About handler shows 0 as
        ' "not determined" and queries again on its next click.
        m_lCurrentVersionMeldaVik = 0

        Try

            ' The shared connection is created lazily from m_strConnection and left open on the
            ' field for reuse by later calls.
            If con Is Nothing Then
                con = New OleDbConnection(m_strConnection)
            End If

            ' ConnectionState is a flag enumeration, so the bitwise And isolates the Open bit
            ' before comparing.
            If ConnectionState.Open <> (con.State And ConnectionState.Open) Then
                con.Open()
            End If

            ' This literal path names the same key as m_strRegistryPath & "Startup", because
            ' registry paths ignore case. The query runs only when Exe_Directory is present.
            If My.Computer.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\MeldaVik\Startup") IsNot Nothing Then
                If My.Computer.Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\MeldaVik\Startup").GetValue("Exe_Directory") IsNot Nothing Then
                    Dim SQL As String = String.Empty
                    ' The build number is kept as text in Description_Dutch of the TariffPrivate
                    ' row whose ID is 0.
                    SQL = "SELECT "
                    SQL = SQL & "Description_Dutch "
                    SQL = SQL & "FROM TariffPrivate "
                    SQL = SQL & "WHERE TariffPrivate_ID = 0"
                    Dim cmd As OleDbCommand = New OleDbCommand(SQL, con)
                    Dim dr As OleDbDataReader = cmd.ExecuteReader(CommandBehavior.Default)

                    While dr.Read

                        ' Val parses the leading numeric part, so "1234 build" gives 1234 and
                        ' non-numeric text gives 0. If several rows match, the last one read wins.
                        m_lCurrentVersionMeldaVik = CLng(Val(dr.Item(0).ToString))
                    End While

                    dr.Close()

                End If
            End If

        Catch ex As OleDbException
            Dim strMessage As String = "OleDbException: " & ex.Message
            MessageBox.Show(Me, strMessage, Application.Current.Resources("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Catch ex As Exception
            Dim strMessage As String = "GetCurrentVersionMeldaVik fout:" & Environment.NewLine & Environment.NewLine & ex.Message
            MessageBox.Show(Me, strMessage, Application.Current.Resources("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
        Finally
            ' Assigning the return value in Finally means the normal path and both Catch paths all
            ' return the field's current value.
            GetCurrentVersionMeldaVik = m_lCurrentVersionMeldaVik
        End Try
    End Function

    ' ------------------------------------------------------------------
    ' Ribbon_ContextMenuOpening
    ' ------------------------------------------------------------------
    Private Sub Ribbon_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        ' Marking the event handled stops the ribbon's own context menu from opening.
        e.Handled = True
    End Sub

    ' ------------------------------------------------------------------
    ' RibbonApplicationMenu_About_Click
    ' Opens a dialog with a simple message
    ' ------------------------------------------------------------------
    Private Sub RibbonApplicationMenu_About_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Try
            Me.Topmost = False ' Remove the window from topmost so the message box will show, then set it back.
            ' The database is queried only while no build number is cached, so an earlier result
            ' of 0 triggers another attempt.
            If m_lCurrentVersionMeldaVik = 0 Then GetCurrentVersionMeldaVik()

            Dim strMessage As String = String.Empty

            ' Test environments get a "TEST" prefix here, and the version text is coloured red
            ' below.
            If m_bIsProduction = False Then
                strMessage = "TEST - Versie 3 - Build "
            Else
                strMessage = "Versie 3 - Build "
            End If

            If m_lCurrentVersionMeldaVik = 0 Then
                strMessage = strMessage & "Niet bepaald"
            Else
                strMessage = strMessage & m_lCurrentVersionMeldaVik.ToString
            End If

            strMessage = strMessage & String.Format(", subversie {0}", My.Application.Info.Version.ToString) & " [27-08-2026]"
            strMessage = strMessage & Environment.NewLine & " (geschikt SQLServer 2014/2016/2019 en Access 2000/2010)"

            ' --------------------------------------------------------------------------------------------------
            ' Open het dialoogscherm 'About'
            Dim dlg = New WindowAbout()
            dlg.txtVersion.Text = strMessage

            If m_bIsProduction = False Then
                dlg.txtVersion.Foreground = System.Windows.Media.Brushes.Red
            End If

            ' The application-title resource is an Object and is converted to String when
            ' assigned.
            strMessage = Application.Current.Resources("applicationTitle")
            strMessage = strMessage & " is gebaseerd op de Windows Presentation Foundation™"

            dlg.txtWPF.FontFamily = New FontFamily("Segoe Condensed")
            dlg.txtWPF.Text = strMessage
            dlg.txtWPF.Foreground = System.Windows.Media.Brushes.DarkGray
            ' ShowDialog blocks until the dialog closes, so the Finally block restores Topmost
            ' only after the user dismisses it.
            dlg.ShowDialog()

        Catch ex As Exception
        Finally
            ' IsChecked is a nullable Boolean that is converted for Topmost, and the inner Try
            ' keeps any failure in that step from leaving the handler.
            Try ' Set this windows back to TopMost if it was still checked
                Me.Topmost = checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked
            Catch ex As Exception
            End Try

        End Try
    End Sub

    ' ------------------------------------------------------------------
    ' RibbonApplicationMenu_Close_Click
    ' ------------------------------------------------------------------
    Private Sub RibbonApplicationMenu_Close_Click(sender As Object, e As RoutedEventArgs)
        ' Close starts the window's normal closing sequence, including any Closing handlers.
        Me.Close()
    End Sub

    ' ------------------------------------------------------------------
    ' RibbonButtonExpand_Click
    ' ------------------------------------------------------------------
    Private Sub RibbonButtonExpand_Click(sender As Object, e As RoutedEventArgs) Handles cmdExpand.Click
        ' Each click flips the ribbon between minimised and expanded.
        If Ribbon.IsMinimized Then
            Ribbon.IsMinimized = False
        Else
            Ribbon.IsMinimized = True
        End If

        ' The tooltip is refreshed after the state change, so it describes the new state.
        SetTooltipRibbonButtonExpand()
    End Sub

    ' ------------------------------------------------------------------
    ' RibbonButtonHelp_Click
    ' ------------------------------------------------------------------
    Private Sub RibbonButtonHelp_Click(sender As Object, e As RoutedEventArgs) Handles cmdHelp.Click

        ' An empty path means GetRegistrySettings did not find the help file, and in that case the
        ' click is silently ignored.
        If m_strPathHelpFile <> "" Then
            Try
                ' Starting a document path opens it with the program Windows associates with its
                ' extension.
                Process.Start(m_strPathHelpFile)
            Catch ex As Exception
                Dim strMessage As String = "RibbonButtonHelp_Click fout" & Environment.NewLine & ex.Message
                MessageBox.Show(Me, strMessage, Application.Current.Resources("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' The user guide is always taken from the Documents folder under the test-data folder in
    ''' ApplicationData, whatever the environment.
    ''' </summary>
    Private Sub RibbonApplicationMenuMenuItem_Help_PDF_Click(sender As Object, e As RoutedEventArgs)
        Try

            Try
                ' With no wildcard, the search pattern matches the file name itself, so the loop
                ' normally opens a single file. A missing folder throws, and the inner Catch
                ' reports it with the exception text.
                Dim filePaths() As String = System.IO.Directory.GetFiles(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\MeldaVik\Database Test\MeldaVikDocuments\", "MeldaVik - Beeldcentrale.pdf")

                If filePaths.Length = 0 Then
                    Dim strMessage As String = "Het bestand 'MeldaVik - Beeldcentrale.pdf' is niet gevonden"
                    MessageBox.Show(Me, strMessage, Application.Current.Resources("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
                Else

                    For Each pdfFile In filePaths
                        Process.Start(pdfFile)

                    Next

                End If
            Catch ex As Exception
                Dim strMessage As String = "Het bestand 'MeldaVik - Beeldcentrale.pdf' is niet gevonden" & Environment.NewLine & Environment.NewLine & ex.Message
                MessageBox.Show(Me, strMessage, Application.Current.Resources("applicationTitle"), MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK)
            End Try

        Catch ex As Exception
        End Try
    End Sub

    Private Sub RibbonApplicationMenuMenuItem_Open_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The Topmost handling matches the About handler, so that dialogs opened by
            ' OpenPictureFile are not hidden behind this window.
            Me.Topmost = False ' Remove the window from topmost so the message box will show, then set it back.
            OpenPictureFile()
        Catch ex As Exception
        Finally
            Try ' Set this windows back to TopMost if it was still checked
                Me.Topmost = checkbox_RibbonTab_Start_PictureCenter_OnTop.IsChecked
            Catch ex As Exception
            End Try
        End Try
    End Sub

End Class
