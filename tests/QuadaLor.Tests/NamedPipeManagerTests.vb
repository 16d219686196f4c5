Imports System.Collections.Concurrent
Imports QuadaLor.NamedPipeAPI
Imports Xunit

''' <summary>
''' De overdracht van de opstartregel van een tweede kopie aan de eerste.
''' </summary>
Public Class NamedPipeManagerTests

    ''' <summary>
    ''' The GUID suffix in "N" format (32 hex digits, no dashes) gives every test its own pipe, so
    ''' parallel tests never receive each other's texts.
    ''' </summary>
    Private Shared Function NewPipeName() As String
        Return "BeeldcentraleTest_" & Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Sub ServerReceivesEveryTextInOrderAndKeepsListening()
        Dim pipeName As String = NewPipeName()
        ' The handler may fire on another thread, so TryTake with a timeout lets the test wait for
        ' it instead of sleeping.
        Dim received As New BlockingCollection(Of String)
        Dim server As New NamedPipeManager(pipeName)
        AddHandler server.ReceiveString, Sub(text) received.Add(text)
        server.StartServer()
        Try
            Dim secondCopy As New NamedPipeManager(pipeName)
            ' Two writes in a row check that the server still accepts a text after handling the
            ' first one.
            Assert.True(secondCopy.Write("[MeldaVik] (1) 42", 5000))
            Assert.True(secondCopy.Write("[MeldaVik] (2) 43 44", 5000))

            Dim first As String = Nothing
            Dim second As String = Nothing
            Assert.True(received.TryTake(first, 5000))
            Assert.True(received.TryTake(second, 5000))
            Assert.Equal("[MeldaVik] (1) 42", first)
            Assert.Equal("[MeldaVik] (2) 43 44", second)
        Finally
            ' Stopping in Finally keeps a failed assertion from leaving the server running.
            server.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub WriteWithNothingListeningReturnsWithinItsTimeout()
        ' No server is started on this fresh name, so nothing listens.
        Dim secondCopy As New NamedPipeManager(NewPipeName())
        Dim watch As Stopwatch = Stopwatch.StartNew()

        Assert.False(secondCopy.Write("[MeldaVik] (1) 42", 300))
        ' The 3000 ms bound allows slow machines yet catches a Write that ignores its 300 ms
        ' timeout.
        Assert.InRange(watch.ElapsedMilliseconds, 0L, 3000L)
    End Sub

End Class
