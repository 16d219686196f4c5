Imports System.IO
Imports System.IO.Pipes
Imports System.Threading

Namespace NamedPipeAPI

    ''' <summary>
    ''' Geeft een tekst door van een tweede kopie van de beeldcentrale aan de eerste, over een named
    ''' pipe met een vaste naam.
    ''' </summary>
    Public Class NamedPipeManager
        Private ReadOnly m_strPipeName As String
        Private m_cancel As CancellationTokenSource = Nothing

        ''' <summary>
        ''' Wordt op de achtergrondthread van de server gegeven, voor elke tekst die een client stuurt.
        ''' </summary>
        Public Event ReceiveString(text As String)

        Public Sub New(pipeName As String)
            m_strPipeName = pipeName
        End Sub

        ''' <summary>
        ''' Luistert op een achtergrondthread, een client na de andere, tot StopServer.
        ''' </summary>
        Public Sub StartServer()
            m_cancel = New CancellationTokenSource()
            Dim token As CancellationToken = m_cancel.Token
            Dim serverThread As New Thread(Sub() Listen(token)) With {.IsBackground = True}
            serverThread.Start()
        End Sub

        Public Sub StopServer()
            If m_cancel IsNot Nothing Then m_cancel.Cancel()
        End Sub

        Private Sub Listen(token As CancellationToken)
            Dim server As NamedPipeServerStream = NewServer()
            Try
                Do
                    server.WaitForConnectionAsync(token).Wait()
                    ' De volgende server luistert al voordat deze client gelezen wordt, zodat een client
                    ' die intussen verbinding maakt niet verloren gaat.
                    Using connected As NamedPipeServerStream = server
                        server = NewServer()
                        Using reader As New StreamReader(connected)
                            RaiseEvent ReceiveString(reader.ReadToEnd())
                        End Using
                    End Using
                Loop
            Catch ex As Exception
                ' StopServer breekt het wachten af; daarmee eindigt de server.
            Finally
                server.Dispose()
            End Try
        End Sub

        Private Function NewServer() As NamedPipeServerStream
            Return New NamedPipeServerStream(m_strPipeName, PipeDirection.In, NamedPipeServerStream.MaxAllowedServerInstances, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
        End Function

        ''' <summary>
        ''' Stuurt de tekst naar de server met deze naam. Geeft False als binnen timeoutMs geen server
        ''' de verbinding aannam.
        ''' </summary>
        Public Function Write(text As String, timeoutMs As Integer) As Boolean
            Try
                Using client As New NamedPipeClientStream(".", m_strPipeName, PipeDirection.Out)
                    client.Connect(timeoutMs)
                    Using writer As New StreamWriter(client)
                        writer.Write(text)
                    End Using
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

End Namespace
