' Keeps browser OAuth login sessions in memory, keyed by the state value, so the callback, the
' background token exchange and the client's polling all find the same record. A session moves
' from None to Pending when the authorization code arrives, then to Approved or Rejected. Ten
' minutes after creation it counts as expired: the next read drops it, and a timer that runs every
' minute removes any left over.
Imports System.Collections.Concurrent
Imports System.Threading
Imports Ralvaria.Models

''' <summary>
''' In-memory OAuth session storage for server-side token exchange.
''' </summary>
Public Class OAuthSessionManager
    Private ReadOnly _sessions As New ConcurrentDictionary(Of String, OAuthSession)
    ''' <summary>
    ''' Measured from CreatedAt and never extended, so a session is expired ten minutes after
    ''' creation however active it was.
    ''' </summary>
    Private ReadOnly _sessionTimeout As TimeSpan = TimeSpan.FromMinutes(10)
    Private ReadOnly _cleanupTimer As Timer

    Public Sub New()
        ' The first cleanup runs one minute after construction and then every minute.
        _cleanupTimer = New Timer(AddressOf CleanupExpiredSessions, Nothing, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1))
    End Sub

    Public Function CreateSession(sState As String, config As OAuthConfigData, Optional sCodeVerifier As String = Nothing) As Boolean
        Try
            If String.IsNullOrWhiteSpace(sState) Then Return False
            ' A duplicate state is refused; TryAdd also returns False if another thread adds the
            ' same state between the check and the add.
            If _sessions.ContainsKey(sState) Then Return False
            Dim session As New OAuthSession(sState, config.id, sCodeVerifier)
            Return _sessions.TryAdd(sState, session)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetSession(sState As String) As OAuthSession
        Try
            If String.IsNullOrWhiteSpace(sState) Then Return Nothing
            ' GetSession is used as the local result variable. An expired session is removed at
            ' the moment it is read, instead of waiting for the timer.
            If Not _sessions.TryGetValue(sState, GetSession) Then Return Nothing
            If IsSessionExpired(GetSession) Then
                _sessions.TryRemove(sState, GetSession)
                Return Nothing
            End If
            Return GetSession
        Catch
            Return Nothing
        End Try
    End Function

    Public Function SetAuthorizationCode(sState As String, sAuthCode As String) As Boolean
        Dim session = GetSession(sState)
        If session Is Nothing Then Return False
        session.AuthCode = sAuthCode
        session.Status = OAuthSessionStatus.Pending
        Return True
    End Function

    Public Function SetTokens(sState As String, sAccessToken As String, sIdToken As String,
                               sRefreshToken As String, iExpiresIn As Integer) As Boolean
        Dim session = GetSession(sState)
        If session Is Nothing Then Return False
        session.AccessToken = sAccessToken
        session.IdToken = sIdToken
        session.RefreshToken = sRefreshToken
        session.ExpiresIn = iExpiresIn
        ' Approved is the status PollOAuthStatus turns into a successful result with these tokens.
        session.Status = OAuthSessionStatus.Approved
        session.OneTimeUse = True
        Return True
    End Function

    Public Function RejectSession(sState As String, sError As String) As Boolean
        Dim session = GetSession(sState)
        If session Is Nothing Then Return False
        session.Status = OAuthSessionStatus.Rejected
        session.ErrorMessage = sError
        Return True
    End Function

    Private Function IsSessionExpired(session As OAuthSession) As Boolean
        Return DateTime.UtcNow - session.CreatedAt > _sessionTimeout
    End Function

    Private Sub CleanupExpiredSessions(state As Object)
        Try
            Dim now As DateTime = DateTime.UtcNow
            For Each kvp In _sessions
                Dim sessionId As String = kvp.Key
                Dim session As OAuthSession = kvp.Value
                ' Uses the same test as IsSessionExpired. The session is marked Expired before
                ' removal, so only a caller already holding the object sees that status.
                ' ConcurrentDictionary allows removing entries while enumerating.
                If now - session.CreatedAt > _sessionTimeout Then
                    session.Status = OAuthSessionStatus.Expired
                    _sessions.TryRemove(sessionId, Nothing)
                End If
            Next
        Catch
        End Try
    End Sub

    Public Sub Dispose()
        If _cleanupTimer IsNot Nothing Then
            _cleanupTimer.Dispose()
        End If
    End Sub
End Class
''' <summary>Represents an OAuth session stored in memory.</summary>
Public Class OAuthSession
    Public Sub New(stateValue As String, providerId As Integer, Optional sCodeVerifier As String = Nothing)
        Me.State = stateValue
        Me.ProviderId = providerId
        Me.CodeVerifier = sCodeVerifier
    End Sub
    Public Property State As String
    Public Property ProviderId As Integer
    Public Property CodeVerifier As String
    ''' <summary>
    ''' Starts at None, meaning the session was created but no code has arrived yet.
    ''' </summary>
    Public Property Status As OAuthSessionStatus = OAuthSessionStatus.None
    Public Property AuthCode As String
    Public Property AccessToken As String
    Public Property IdToken As String
    Public Property RefreshToken As String
    Public Property ExpiresIn As Integer
    Public Property ErrorMessage As String
    ''' <summary>
    ''' Set once, when the session object is constructed; it is the only timestamp used for expiry.
    ''' </summary>
    Public Property CreatedAt As DateTime = DateTime.UtcNow
    Public Property OneTimeUse As Boolean = False
    Public Property User As String
    Public Property Email As String
    Public Property Username As String
    Public Property Login As LoggedInUserRoleData
End Class
''' <summary>Status of an OAuth session.</summary>
Public Enum OAuthSessionStatus
    None
    Pending
    Approved
    Rejected
    Expired
End Enum
