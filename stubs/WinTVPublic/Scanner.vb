' Stand-in for the Hauppauge WinTV SDK, the channel scanners: no antenna is attached, so a scan finds
' no channel and ends. Replace it with the real SDK on a machine with the card.
Imports TVServices.Core

Namespace WinTVPublic

    Public Enum AnalogTuningType
        Cable = 0
        Air = 1
    End Enum

End Namespace

Namespace WinTVPublic.Scanner

    Public Class ChannelScan
        Private ReadOnly m_strSource As String
        Private m_bStarted As Boolean = False

        Friend Sub New(strSource As String)
            m_strSource = strSource
        End Sub

        Public ReadOnly Property StillScanning As Boolean = False

        Public Sub Start()
            m_bStarted = True
        End Sub

        Public Sub [Stop]()
            m_bStarted = False
        End Sub

        Public Overridable Function GetStatusDescription() As String
            If m_bStarted Then
                Return m_strSource & ": geen signaal, 0 kanalen gevonden"
            End If
            Return m_strSource & ": niet gestart"
        End Function

        Public Function CheckForChannels() As List(Of Channel)
            Return New List(Of Channel)
        End Function
    End Class

    Public Class ChannelScanDVBS
        Inherits ChannelScan

        Private ReadOnly m_lnbs As New Dictionary(Of Integer, String)
        Private m_diseqc As BoardSourceDVBS.DiseqcType = BoardSourceDVBS.DiseqcType.None

        Friend Sub New()
            MyBase.New("DVB-S")
        End Sub

        Public Function GetSatelliteNames() As List(Of String)
            Return New List(Of String) From {"Astra 19.2E", "Astra 23.5E", "Astra 28.2E", "Hotbird 13.0E"}
        End Function

        Public Sub Configure_LNB(index As Integer, satelliteName As String, lof1 As Integer, lofSwitch As Integer, lof2 As Integer, mode As Integer)
            m_lnbs(index) = satelliteName & " (" & lof1 & "/" & lofSwitch & "/" & lof2 & ", " & mode & ")"
        End Sub

        Public Sub Configure_LNBs(diseqc As BoardSourceDVBS.DiseqcType)
            m_diseqc = diseqc
        End Sub

        Public Overrides Function GetStatusDescription() As String
            Return MyBase.GetStatusDescription() & " (" & m_diseqc.ToString & ": " & String.Join(", ", m_lnbs.Values) & ")"
        End Function
    End Class

    Public Class ChannelScanAnalog
        Inherits ChannelScan

        Public Enum ExternalInput
            Composite
            SVideo
        End Enum

        Friend Sub New(country As Integer, tuningType As AnalogTuningType)
            MyBase.New("Analoog (land " & country & ", " & tuningType.ToString & ")")
        End Sub

        Public Function CreateExternalInputChannel(index As Integer, name As String, input As ExternalInput) As Channel
            Return New Channel With {.PreferredName = name, .Description = "Externe ingang " & index & " (" & input.ToString & ")"}
        End Function
    End Class

End Namespace
