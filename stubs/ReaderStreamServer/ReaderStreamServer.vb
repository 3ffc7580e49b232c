' Stand-in for the XPressEntry server's reader-stream websocket, which 011's cWebSocket keeps open:
' ws://127.0.0.1:port/reader_stream?guid=... . A known reader guid gets a text heartbeat at once and
' then every interval, carrying "&versions_hash=X" (a hash of the server's table versions); an
' unknown guid gets "invalid guid" and is closed.
Imports System.Security.Cryptography
Imports System.Text
Imports WebSocketSharp
Imports WebSocketSharp.Server

Public Class ReaderStreamServer
    Private Const PATH As String = "/reader_stream"
    Private ReadOnly m_server As WebSocketServer
    Private ReadOnly m_guids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_versions As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
    Private ReadOnly m_iHeartbeatMs As Integer
    Private m_timer As Threading.Timer

    Public Sub New(iPort As Integer, Optional iHeartbeatMs As Integer = 1000)
        m_iHeartbeatMs = iHeartbeatMs
        m_server = New WebSocketServer(System.Net.IPAddress.Loopback, iPort)
        m_server.Log.Output = Sub(d, f)
                              End Sub
        m_server.AddWebSocketService(Of ReaderStreamSession)(PATH, Sub(s) s.Owner = Me)
    End Sub

    Public Sub Start()
        m_server.Start()
        m_timer = New Threading.Timer(Sub() Broadcast(Heartbeat()), Nothing, m_iHeartbeatMs, m_iHeartbeatMs)
    End Sub

    Public Sub [Stop]()
        If m_timer IsNot Nothing Then m_timer.Dispose()
        m_server.Stop()
    End Sub

    Public Sub AddReader(sGuid As String)
        SyncLock m_guids
            m_guids.Add(sGuid)
        End SyncLock
    End Sub

    Friend Function IsKnownReader(sGuid As String) As Boolean
        SyncLock m_guids
            Return sGuid IsNot Nothing AndAlso m_guids.Contains(sGuid)
        End SyncLock
    End Function

    ''' <summary>Records a table's version; the next heartbeat carries the new hash.</summary>
    Public Sub SetVersion(sTable As String, sVersion As String)
        SyncLock m_versions
            m_versions(sTable) = sVersion
        End SyncLock
    End Sub

    Public Function VersionsHash() As String
        Dim sb As New StringBuilder
        SyncLock m_versions
            For Each kv In m_versions
                sb.Append(kv.Key).Append("="c).Append(kv.Value).Append(vbLf)
            Next
        End SyncLock
        Using sha As SHA1 = SHA1.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString()))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Friend Function Heartbeat() As String
        Return "heartbeat&time=" & DateTime.UtcNow.ToString("o") & "&versions_hash=" & VersionsHash()
    End Function

    Private Sub Broadcast(sMsg As String)
        Dim host As WebSocketServiceHost = m_server.WebSocketServices(PATH)
        If host IsNot Nothing Then host.Sessions.Broadcast(sMsg)
    End Sub

    ''' <summary>Closes every open reader stream, as a server restart would.</summary>
    Public Sub DropConnections()
        Dim sessions As WebSocketSessionManager = m_server.WebSocketServices(PATH).Sessions
        For Each sId As String In sessions.IDs.ToList()
            sessions.CloseSession(sId)
        Next
    End Sub
End Class

Public Class ReaderStreamSession
    Inherits WebSocketBehavior
    Friend Owner As ReaderStreamServer

    Protected Overrides Sub OnOpen()
        If Owner.IsKnownReader(Context.QueryString("guid")) Then
            Send(Owner.Heartbeat())
        Else
            Send("invalid guid")
            Sessions.CloseSession(ID)
        End If
    End Sub
End Class
