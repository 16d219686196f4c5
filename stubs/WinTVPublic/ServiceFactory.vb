' Stand-in for the Hauppauge WinTV SDK, its entry point: one shared instance that hands out the
' board, the stored channels, the scanners and live TV. Replace it with the real SDK on a machine
' with the card.
Imports TVServices.Core

Namespace WinTVPublic

    Public Class ServiceFactory
        Private Shared s_instance As ServiceFactory = Nothing
        Private ReadOnly m_board As New Board()

        Public Shared Function GetInstance() As ServiceFactory
            If s_instance Is Nothing Then s_instance = New ServiceFactory()
            Return s_instance
        End Function

        Public Function GetBoards() As List(Of Board)
            Return New List(Of Board) From {m_board}
        End Function

        Public Function GetAllChannels() As List(Of Channel)
            Return Channel.LoadAll()
        End Function

        Public Function GetSystemStatus() As String
            Return "Apparaat: " & m_board.FriendlyName & Environment.NewLine &
                   "Aanwezig: " & If(m_board.Present, "ja", "nee") & Environment.NewLine &
                   "Opgeslagen kanalen: " & GetAllChannels().Count
        End Function

        Public Function StartLiveTV(handle As IntPtr, channel As Channel) As LiveTVServices
            If channel Is Nothing Then Return Nothing
            Return New LiveTVServices(handle, channel)
        End Function

        Public Function GetChannelScannerDVBT(board As Board) As Scanner.ChannelScan
            Return New Scanner.ChannelScan("DVB-T")
        End Function

        Public Function GetChannelScannerATSC(board As Board, firstChannel As Integer, lastChannel As Integer) As Scanner.ChannelScan
            Return New Scanner.ChannelScan("ATSC " & firstChannel & "-" & lastChannel)
        End Function

        Public Function GetChannelScannerQAM(board As Board, firstChannel As Integer, lastChannel As Integer) As Scanner.ChannelScan
            Return New Scanner.ChannelScan("QAM " & firstChannel & "-" & lastChannel)
        End Function

        Public Function GetChannelScannerDVBS(board As Board) As Scanner.ChannelScanDVBS
            Return New Scanner.ChannelScanDVBS()
        End Function

        Public Function GetChannelScannerAnalog(board As Board, country As Integer, tuningType As AnalogTuningType) As Scanner.ChannelScanAnalog
            Return New Scanner.ChannelScanAnalog(country, tuningType)
        End Function
    End Class

End Namespace
