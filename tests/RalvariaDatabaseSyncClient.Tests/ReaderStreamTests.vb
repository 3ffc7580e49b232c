' Runs cWebSocket against a ReaderStreamServer on a free local port and watches it only through
' its events. Handlers release a semaphore or set an event. The test thread waits on those with
' timeouts and reads the stopwatch or collected versions. Whether or not the asserts pass, the
' Finally block stops the checker timer, aborts the stream and stops the server.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Stubs.ReaderStream

Public Class ReaderStreamTests
    <Fact>
    Public Sub ConnectsReportsTheVersionAndReconnectsAfterADrop()
        Dim iPort As Integer = FreePort()
        Dim srv As New ReaderStreamServer(iPort)
        ' The server knows this GUID, so the client is accepted. The version sent back must be the
        ' server's VersionsHash, not the raw "12".
        srv.AddReader("reader-guid")
        srv.SetVersion("users", "12")
        srv.Start()
        Dim ws As New cWebSocket("127.0.0.1", "1", "reader-guid", iPort, False)
        ' The semaphore counts connects. After DropConnections, the second Wait succeeds only when
        ' a reconnect raises ReaderStreamConnected again.
        Dim connected As New SemaphoreSlim(0), versions As New Concurrent.BlockingCollection(Of String)
        AddHandler ws.ReaderStreamConnected, Sub() connected.Release()
        AddHandler ws.ServerVersionReceived, Sub(v) versions.Add(v)
        Try
            Assert.True(connected.Wait(10000))
            Assert.True(ws.Connected)
            Dim sVersion As String = Nothing
            Assert.True(versions.TryTake(sVersion, 5000))
            Assert.Equal(srv.VersionsHash(), sVersion)

            srv.DropConnections()
            ' The reconnect gets 15 s, against 10 s for the first connect.
            Assert.True(connected.Wait(15000))
        Finally
            ws.StopCheckerTimer()
            ws.AbortReaderStream()
            srv.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub PausesOnAnInvalidGuid()
        Dim iPort As Integer = FreePort()
        Dim srv As New ReaderStreamServer(iPort)
        srv.Start()
        ' The server has no readers added, so this GUID is unknown: the socket connects, then gets
        ' rejected.
        Dim ws As New cWebSocket("127.0.0.1", "1", "unknown-guid", iPort, False)
        Dim connected As New ManualResetEventSlim(), disconnected As New ManualResetEventSlim()
        Dim sw As New Stopwatch
        AddHandler ws.ReaderStreamConnected, Sub()
                                                 ' The stopwatch spans ReaderStreamConnected to
                                                 ' ReaderStreamDisconnected. That span must reach at
                                                 ' least 4500 ms.
                                                 sw.Start()
                                                 connected.Set()
                                             End Sub
        AddHandler ws.ReaderStreamDisconnected, Sub()
                                                    sw.Stop()
                                                    disconnected.Set()
                                                End Sub
        Try
            Assert.True(connected.Wait(10000))
            Assert.True(disconnected.Wait(15000))
            ' The server closes right after "invalid guid"; the client sees the close only after its pause.
            Assert.True(sw.ElapsedMilliseconds >= 4500, sw.ElapsedMilliseconds.ToString())
        Finally
            ws.StopCheckerTimer()
            ws.AbortReaderStream()
            srv.Stop()
        End Try
    End Sub
End Class
