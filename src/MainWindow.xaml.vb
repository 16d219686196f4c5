' Code-behind for the main window, which keeps one running instance and holds the window's
' playback, database, path and drag state in fields. On initialization it counts processes that
' share this process's name. A later launch passes its trimmed command-line text to the running
' instance through a named pipe and then ends. The first instance shows the splash screen, parses
' its own command text, and then resolves the database path and reads registry settings.
Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows.Input
Imports System.Windows.Threading
Imports QuadaLor.clsUtilities
Imports QuadaLor.Request
Imports TVEngine.Events
Imports TVLibrary.Interfaces
Imports TVService
Imports TVService.Channels
Imports TVServiceClients
Imports TVServices.Core
Imports WinTVPublic
Imports System.Windows.Ink
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' ChrW(160) is a non-breaking space, so when a label wraps, the words joined by it stay
    ''' together on one line.
    ''' </summary>
    Private Const NonBreakingSpace As String = ChrW(160)
    ''' <summary>
    ''' Both save-result labels start with the same prefix, so the status text differs only in its
    ''' ending.
    ''' </summary>
    Private Const SaveResult_NotSaved As String = NonBreakingSpace & "Resultaat" & NonBreakingSpace & "bevraging" & NonBreakingSpace
    Private Const SaveResult_Saved As String = NonBreakingSpace & "Resultaat" & NonBreakingSpace & "bevraging opgeslagen "
    Private ReadOnly m_strAppTitle As String = "MeldaVik Beeldcentrale"

    Private serviceFactory As WinTVPublic.ServiceFactory
    Private liveTVServices_TV As WinTVPublic.LiveTVServices = Nothing

    Private statusTimer As DispatcherTimer = Nothing

    Private channels As List(Of TVServices.Core.Channel)
    Private currentPictures As ObservableCollection(Of CurrentPicture) = Nothing
    Private currentChannels As ObservableCollection(Of ChannelInformation)
    Private boards As List(Of TVServices.Core.Board)

    Private m_bServiceFactoryIsPresent As Boolean = False
    Private m_bHauppauge_IsPaused As Boolean = False
    Private m_bHauppauge_IsPlaying As Boolean = False
    Private m_bHauppauge_IsVisible As Boolean = False
    Private m_bHauppauge_IsRecording As Boolean = False
    Private m_bMediaElement_IsPaused As Boolean = False
    Private m_bMediaElement_IsPlaying As Boolean = False
    Private m_bMediaElement_IsVisible As Boolean = False
    Private m_bIsMute As Boolean = False
    Private m_bIsSQLServer As Boolean = False
    Private m_bIsLoading As Boolean = True
    Private m_bIsProduction As Boolean = False
    Private m_bNoRecurrency As Boolean = False
    Private m_bHasBeenDropped As Boolean = False
    Private m_bIsDragging As Boolean = False
    ''' <summary>
    ''' A later instance writes its command to a pipe with this name, so the running instance must
    ''' read from the same name.
    ''' </summary>
    Private ReadOnly m_strNamedPipeName As String = "BeeldcentraleTest"
    Private m_strExtraSmallImageSource As String = "16"
    Private m_strSmallImageSource As String = "16"
    Private m_strLargeImageSource As String = "32"
    Private m_strExtraLargeImageSource As String = "48"
    Private m_strCurrentDatabaseNameAndDirectory As String = String.Empty
    Private m_strRegistryPath As String = String.Empty
    Private m_strPathHelpFile As String = String.Empty
    Private m_strConnection As String = String.Empty
    Private m_strMyCommand As String = String.Empty
    Private m_strLastSearchPath As String = String.Empty
    Private m_strLastVideoPath As String = String.Empty
    Private m_strLastChannel As String = String.Empty
    Private m_strLastTab As String = String.Empty
    Private m_strTempRecordingFile As String = String.Empty
    Private channelIndex As Integer = 0
    ''' <summary>
    ''' Starts at -1, which is never a valid list index, so at start no channel counts as the last
    ''' one selected.
    ''' </summary>
    Private channelIndex_Last As Integer = (-1)
    Private m_iLastIndexVideo As Integer = (-1)
    Private m_iInstantiated As Integer = 0
    Private m_iCurrentPage As Integer = 0
    Private m_iStatusbarCounter As Integer = 0
    Private m_lCurrentVersionMeldaVik As Long = 0L
    Private ReadOnly dblSplitterHorizontal As Double = 0
    Private ReadOnly dblSplitterVertical As Double = 0
    Private startPoint As System.Windows.Point = New System.Windows.Point()
    Private touchPoint As System.Windows.Input.TouchPoint = Nothing
    Private cursorPosition As System.Windows.Point = New System.Windows.Point()
    Private currImage As System.Drawing.Image

    Private PipeManager As NamedPipeManager = Nothing
    Private con As OleDbConnection = Nothing

    Public Sub New()
        ' Dit aanroep is vereist door de designer.
        InitializeComponent()
        ' Voeg eventuele initialisaties toe na de InitializeComponent-aanroep.

    End Sub

#Region "MainWindow_Initialized"
    ''' <summary>
    ''' http://stackoverflow.com/questions/10705302/where-mainwindow-initialized-is-run
    ''' http://www.codeproject.com/KB/tips/ApplicationAndOrWindowsSingleInstance.aspx
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        Try
            ' The count includes the current process, so a value above 1 means at least one other
            ' process with the same name is running. Any such process counts, not just this
            ' application's window.
            If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
                Try
                    Dim strCommand As String = Trim(My.Application.MijnCommand)
                    ' With an empty command there is nothing to forward, so the pipe write is
                    ' skipped and the process still exits.
                    If Not (strCommand = String.Empty) Then
                        Dim namedPipe As New NamedPipeManager(m_strNamedPipeName)
                        namedPipe.Write(strCommand, 300)
                    End If
                    ' A second instance always ends here and never shows a window.
                    Environment.Exit(0)
                Catch ex As Exception
                    ' If the pipe write throws, the process still exits, so a failed handoff never
                    ' leaves a second window open.
                    Environment.Exit(0)
                End Try
            Else
                ' Only the first instance reaches this branch, so the splash screen and the
                ' command parsing happen once per running application.
                My.Application.ShowSplash()
                Dim sMijnCommand As String = Trim(My.Application.MijnCommand)
                ParseMijnCommand(sMijnCommand, False)
            End If
        Catch ex As Exception
            ' The message starts with the method name and a blank line so the failing step can be
            ' identified. The dialog title comes from the "applicationTitle" application resource
            ' rather than from m_strAppTitle.
            Dim strExceptionMessage As String
            strExceptionMessage = "MainWindow_Initialized" & Environment.NewLine & Environment.NewLine
            strExceptionMessage += ex.Message

            System.Windows.MessageBox.Show(Me,
                   strExceptionMessage,
                   CStr(System.Windows.Application.Current.Resources("applicationTitle")),
                   System.Windows.MessageBoxButton.OK,
                   System.Windows.MessageBoxImage.Information,
                   System.Windows.MessageBoxResult.OK)
        End Try

        ' These calls sit outside the Try, so they also run after an error was caught and shown.
        ' They are not reached in the second-instance path, because Environment.Exit ends the
        ' process first. The database path is resolved before the registry settings are read.
        CurrentPath_Database()
        GetRegistrySettings()
    End Sub
#End Region


End Class
