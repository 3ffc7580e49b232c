' Runs a self-restarting WebSocket client against the server's reader_stream endpoint, identified
' by a guid, and reports connection state and the server version through events. The constructor
' builds a background thread that opens the socket and then idles, and starts a timer that first
' fires after 2 seconds and then every 5. Each tick starts the thread when the socket is not
' connected. When it is connected but no message has arrived for a minute, the tick tears the
' socket and thread down, waits 10 seconds and starts fresh. Socket callbacks set the connected
' flag and stamp the last-message time under dtLastUpdateLock, which the timer reads.
Imports System.Security.Authentication
Imports WebSocket4Net

Public Class cWebSocket
    Public Event ServerVersionReceived(sVersion As String)
    Public Event ReaderStreamConnected()
    Public Event ReaderStreamDisconnected()
    Public Event WebsocketMessage(sMsg As String)

    Private m_tRunningThread As Threading.Thread = Nothing
    Private m_sServerIP As String = ""
    Public Property sServerIP As String
        Get
            Return m_sServerIP
        End Get
        Set(value As String)
            m_sServerIP = value
        End Set
    End Property
    Private m_iWebsocketPort As Integer = 0
    Public Property iWebsocketPort As Integer
        Get
            Return m_iWebsocketPort
        End Get
        Set(value As Integer)
            m_iWebsocketPort = value
        End Set
    End Property
    Private m_bSSLWebsocket As Boolean = True
    Public Property bSSLWebsocket As Boolean
        Get
            Return m_bSSLWebsocket
        End Get
        Set(value As Boolean)
            m_bSSLWebsocket = value
        End Set
    End Property
    ''' <summary>
    ''' Tears down any previous socket and thread before building the replacement; the new thread is
    ''' not started here.
    ''' </summary>
    Private Sub CreateReaderStreamThread()
        AbortReaderStream()
        m_tRunningThread = New Threading.Thread(AddressOf RunWebsocketClient)
        m_tRunningThread.Name = "Websocket Client Thread"
        m_tRunningThread.IsBackground = True
    End Sub
    ''' <summary>
    ''' Nothing connects until the first timer tick calls StartReaderStream, because the constructor
    ''' only creates the thread.
    ''' </summary>
    Public Sub New(sServerIP As String, sReaderID As String, sGuid As String, iWebSocketPort As Integer, bUseSSLWebSocket As Boolean)
        Me.m_sServerIP = sServerIP
        Me.m_iWebsocketPort = iWebSocketPort
        Me.m_bSSLWebsocket = bUseSSLWebSocket

        Me.m_sGuid = sGuid
        Me.m_sReaderID = sReaderID

        CreateReaderStreamThread()

        m_tWatchdogCheckerTimer = New Threading.Timer(New Threading.TimerCallback(AddressOf CheckToRestartReaderStream), Nothing, 2000, 5000)
    End Sub

    Private Sub CheckToRestartReaderStream()
        ' As a Static local it persists across ticks, so a tick that arrives while an earlier one
        ' is still running, including its 10-second sleep, does nothing.
        Static bProcessing As Boolean = False

        If Not bProcessing Then
            Try
                bProcessing = True
                If m_bLiveStreamConnected Then
                    Dim dt As DateTime = Now
                    SyncLock dtLastUpdateLock
                        dt = m_dtLastUpdate
                    End SyncLock

                    Dim ts As TimeSpan = Now - dt
                    ' For example, a tick 65 seconds after the last message exceeds the one-minute
                    ' limit, so the stream is restarted.
                    If ts > m_tsAliveTime Then
                        AbortReaderStream()
                        Threading.Thread.Sleep(10000)

                        CreateReaderStreamThread()
                        StartReaderStream()

                        SyncLock dtLastUpdateLock
                            ' Resetting the stamp gives the new connection a full minute before it
                            ' can be judged stale.
                            m_dtLastUpdate = Now
                        End SyncLock
                    End If

                Else
                    CreateReaderStreamThread()
                    StartReaderStream()
                End If
            Catch ex As Exception
            Finally
                bProcessing = False
            End Try
        End If
    End Sub
    Public Sub StopCheckerTimer()
        If m_tWatchdogCheckerTimer IsNot Nothing Then
            m_tWatchdogCheckerTimer.Change(-1, -1)
            m_tWatchdogCheckerTimer.Dispose()
            m_tWatchdogCheckerTimer = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Thread.Start fails if this thread was already started or cleared by AbortReaderStream, so
    ''' CreateReaderStreamThread must run first.
    ''' </summary>
    Public Sub StartReaderStream()
        m_tRunningThread.Start()
    End Sub
    Private m_bLiveStreamConnected As Boolean = False
    ''' <summary>
    ''' ReaderStreamDisconnected is raised only while the flag is set, so repeated calls signal it
    ''' once. Errors from closing the socket are caught and clear ws, and the client thread is
    ''' aborted.
    ''' </summary>
    Public Sub AbortReaderStream()
        If m_bLiveStreamConnected Then
            m_bLiveStreamConnected = False
            RaiseEvent ReaderStreamDisconnected()
        End If

        Try
            If ws IsNot Nothing Then
                ws.Close()
                ws.Dispose()
            End If
        Catch ex As Exception
            ws = Nothing
        End Try

        If m_tRunningThread IsNot Nothing Then
            Try
                m_tRunningThread.Abort()
            Catch ex As Exception
            End Try
            m_tRunningThread = Nothing
        End If
    End Sub
    Public ReadOnly Property Connected
        Get
            Return m_bLiveStreamConnected
        End Get
    End Property
    Private m_sGuid As String = ""
    Private m_sReaderID As String = ""
    ''' <summary>
    ''' Every message, not only version messages, refreshes the timestamp the watchdog checks.
    ''' </summary>
    Public Sub WebSocketClientMessage(sender As Object, e As MessageReceivedEventArgs)
        Dim sMsg As String = e.Message

        ' ParseURL matches only "&versions_hash=", so the key must follow an ampersand.
        Dim sServerVersion As String = ParseURL(sMsg, "versions_hash")
        If Not String.IsNullOrEmpty(sServerVersion) Then
            RaiseEvent ServerVersionReceived(sServerVersion)
        End If

        SyncLock dtLastUpdateLock
            m_dtLastUpdate = Now
        End SyncLock

        ' An invalid-guid reply holds up this message callback for 5 seconds.
        If sMsg.ToLower.Contains("invalid guid") Then
            System.Threading.Thread.Sleep(5000)
        End If
    End Sub
    Public Sub WebsocketConnectionClosed(sender As Object, e As EventArgs)
        m_bLiveStreamConnected = False
        RaiseEvent ReaderStreamDisconnected()
    End Sub
    Public Sub WebsocketConnectionError(sender As Object, e As EventArgs)
        m_bLiveStreamConnected = False
        RaiseEvent ReaderStreamDisconnected()
    End Sub
    Public Sub WebsocketConnectionOpened(sender As Object, e As EventArgs)
        m_bLiveStreamConnected = True
        RaiseEvent ReaderStreamConnected()
    End Sub
    Private ws As WebSocket = Nothing

    Private m_tWatchdogCheckerTimer As Threading.Timer = Nothing
    Private m_dtLastUpdate As DateTime = Now
    Private dtLastUpdateLock As New Object

    ''' <summary>
    ''' Silence longer than this while connected makes the watchdog restart the stream.
    ''' </summary>
    Private m_tsAliveTime As New TimeSpan(0, 1, 0)

    Private m_sLastMessage As String = ""
    ''' <summary>
    ''' After Open the thread only sleeps in a loop while the socket's events do the work; the loop
    ''' ends only when AbortReaderStream aborts the thread.
    ''' </summary>
    Private Sub RunWebsocketClient()
        Dim sURL As String = "ws://"
        If m_bSSLWebsocket Then
            sURL = "wss://"
        End If

        sURL += Me.m_sServerIP & ":" & Me.m_iWebsocketPort & "/reader_stream?guid=" & Me.m_sGuid
        RaiseEvent WebsocketMessage("Attempting to connect to Websocket: " & sURL)

        ws = New WebSocket(sURL, "", WebSocketVersion.Rfc6455)
        ws.Security.AllowUnstrustedCertificate = False
        AddHandler ws.MessageReceived, AddressOf WebSocketClientMessage
        AddHandler ws.Closed, AddressOf WebsocketConnectionClosed
        AddHandler ws.Error, AddressOf WebsocketConnectionError
        AddHandler ws.Opened, AddressOf WebsocketConnectionOpened

        ' Certificate checks are left strict, and only TLS 1.2 is enabled for wss connections.
        ws.Security.AllowCertificateChainErrors = False
        ws.Security.EnabledSslProtocols = SslProtocols.Tls12
        ws.Security.AllowNameMismatchCertificate = False
        ws.EnableAutoSendPing = True
        ws.NoDelay = True
        ws.Open()

        While True
            If Me.m_bLiveStreamConnected Then
            End If

            Threading.Thread.Sleep(500)
        End While

        Return
    End Sub
    ''' <summary>
    ''' Returns the text between "&amp;name=" and the next "&amp;" or the end of the string, matched
    ''' case-insensitively, or "" when the key is not found. For example,
    ''' "a=1&amp;versions_hash=ab12&amp;x=2": InStr gives 4, start becomes 4+13+2=19, the next
    ''' "&amp;" is at 23, and Mid returns "ab12".
    ''' </summary>
    Private Function ParseURL(sURL As String, sSection As String) As String
        Dim sValue As String = ""
        Dim start As Integer = 0
        Dim iStop As Integer = 0

        start = InStr(sURL, "&" & sSection & "=", CompareMethod.Text)
        If start > 0 Then
            start += Len(sSection) + 2
            iStop = InStr(start, sURL, "&", CompareMethod.Text)
            If iStop <= 0 Then
                iStop = Len(sURL) + 1
            End If
            sValue = Mid(sURL, start, iStop - start)
        End If

        Return sValue
    End Function
End Class
