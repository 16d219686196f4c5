Imports System.Windows.Threading

Imports DataModel
Imports System.Net.Mail

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "VB generated"
#End Region

    ''' <summary>
    ''' Een tweede kopie gaf zijn opstartregel door via de named pipe: dit venster naar voren halen en
    ''' de gebruiker vragen of de beeldcentrale apart moet worden geopend.
    ''' </summary>
    Private Sub ShowNamedPipeMediaElement(sMijnCommand As String)
        Activate()
        ParseMijnCommand(sMijnCommand, True)
    End Sub

    ''' <summary>
    ''' Na maximaliseren of herstellen het live TV-beeld opnieuw laten passen, zoals de splitters doen.
    ''' </summary>
    Private Sub Window_StateChanged(sender As Object, e As EventArgs)
        If liveTVServices_TV IsNot Nothing Then
            liveTVServices_TV.WindowResized()
        End If
    End Sub

End Class
