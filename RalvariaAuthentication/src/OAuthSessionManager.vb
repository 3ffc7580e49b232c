' Tracks OAuth logins in progress in a thread-safe dictionary keyed by the state string. A session
' starts as Waiting with a ten-minute expiry and the code verifier. It moves to CodeReceived when
' a code arrives, to Approved once tokens are stored, or to Rejected on failure. Callers read it
' with GetSessionStatus or GetSession and drop it with RemoveSession. A timer started in the
' constructor removes expired entries every minute, and the update methods return False for any
' state no longer present.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Web
Imports Ralvaria.Models

''' <summary>
''' Manages OAuth login sessions with timeout and cleanup
''' </summary>
Public Class OAuthSessionManager
    ''' <summary>
    ''' Values are mutable objects, so the update methods change a stored session in place without
    ''' re-adding it.
    ''' </summary>
    Private ReadOnly _sessions As New ConcurrentDictionary(Of String, OAuthSession)
    Private ReadOnly _cleanupTimer As Timer
    ''' <summary>
    ''' Expiry is set once at creation; none of the update methods extend it.
    ''' </summary>
    Private Const SESSION_TIMEOUT_MINUTES As Integer = 10

    ''' <summary>
    ''' The timer first fires one minute after construction and then every minute on a thread-pool
    ''' thread, so cleanup can overlap with other calls.
    ''' </summary>
    Public Sub New()
        ' Run cleanup every minute
        _cleanupTimer = New Timer(AddressOf CleanupExpiredSessions, Nothing, TimeSpan.FromMinutes(1), TimeSpan.FromMinutes(1))
    End Sub

    ''' <summary>
    ''' Create a new OAuth session
    ''' </summary>
    Public Function CreateSession(ByVal state As String, ByVal provider As OAuthConfigData, ByVal codeVerifier As String) As Boolean
        Dim session As New OAuthSession() With {
            .State = state,
            .ProviderName = provider.Name,
            .ProviderId = provider.id,
            .Status = OAuthSessionStatus.Waiting,
            .CreatedAt = DateTime.UtcNow,
            .ExpiresAt = DateTime.UtcNow.AddMinutes(SESSION_TIMEOUT_MINUTES),
            .CodeVerifier = codeVerifier
        }

        ' TryAdd returns False when the state already exists and leaves that session untouched, so
        ' a repeated state cannot overwrite a login in progress.
        Return _sessions.TryAdd(state, session)
    End Function

    ''' <summary>
    ''' Update session with authorization code from OAuth callback
    ''' </summary>
    Public Function SetAuthorizationCode(ByVal state As String, ByVal code As String) As Boolean
        Dim session As OAuthSession = Nothing
        If _sessions.TryGetValue(state, session) Then
            ' Neither status nor expiry is checked, so a code for a Rejected or expired session
            ' still marks it CodeReceived.
            session.AuthorizationCode = code
            session.Status = OAuthSessionStatus.CodeReceived
            session.UpdatedAt = DateTime.UtcNow
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Update session with tokens after successful token exchange
    ''' </summary>
    Public Function SetTokens(ByVal state As String, ByVal accessToken As String, ByVal idToken As String, ByVal refreshToken As String, ByVal expiresIn As Integer) As Boolean
        Dim session As OAuthSession = Nothing
        If _sessions.TryGetValue(state, session) Then
            session.AccessToken = accessToken
            session.IdToken = idToken
            session.RefreshToken = refreshToken
            ' expiresIn counts seconds from this call; for example, 3600 gives a token expiry one
            ' hour from now.
            session.TokenExpiresAt = DateTime.UtcNow.AddSeconds(expiresIn)
            session.Status = OAuthSessionStatus.Approved
            session.UpdatedAt = DateTime.UtcNow
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Mark session as rejected/failed
    ''' </summary>
    Public Function RejectSession(ByVal state As String, ByVal errorMessage As String) As Boolean
        Dim session As OAuthSession = Nothing
        If _sessions.TryGetValue(state, session) Then
            session.Status = OAuthSessionStatus.Rejected
            session.ErrorMessage = errorMessage
            session.UpdatedAt = DateTime.UtcNow
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Get session status
    ''' </summary>
    Public Function GetSessionStatus(ByVal state As String) As OAuthSessionStatus
        Dim session As OAuthSession = Nothing
        If _sessions.TryGetValue(state, session) Then
            ' Check if expired
            If session.ExpiresAt < DateTime.UtcNow Then
                ' Expiry is also detected here on read, so a caller polling between expiry and the
                ' next cleanup sees Expired; after cleanup the result becomes NotFound.
                session.Status = OAuthSessionStatus.Expired
            End If
            Return session.Status
        End If
        Return OAuthSessionStatus.NotFound
    End Function

    ''' <summary>
    ''' Get full session data
    ''' </summary>
    Public Function GetSession(ByVal state As String) As OAuthSession
        Dim session As OAuthSession = Nothing
        ' On a miss, TryGetValue leaves session as Nothing, so unknown states return Nothing.
        _sessions.TryGetValue(state, session)
        Return session
    End Function

    ''' <summary>
    ''' Remove a session (after it's been consumed)
    ''' </summary>
    Public Function RemoveSession(ByVal state As String) As Boolean
        Dim session As OAuthSession = Nothing
        Return _sessions.TryRemove(state, session)
    End Function

    ''' <summary>
    ''' Cleanup expired sessions
    ''' </summary>
    Private Sub CleanupExpiredSessions(ByVal stateInfo As Object)
        Dim now = DateTime.UtcNow
        Dim expiredKeys As New List(Of String)

        ' Keys are collected first and removed afterwards. Enumerating the concurrent dictionary
        ' does not fail when other threads add or remove entries meanwhile.
        For Each kvp In _sessions
            If kvp.Value.ExpiresAt < now Then
                expiredKeys.Add(kvp.Key)
            End If
        Next

        For Each key In expiredKeys
            RemoveSession(key)
        Next
    End Sub

    Public Sub Dispose()
        ' After this runs, lookups report NotFound and updates return False.
        _cleanupTimer?.Dispose()
        _sessions.Clear()
    End Sub
End Class

''' <summary>
''' Represents an OAuth login session
''' </summary>
Public Class OAuthSession
    ''' <summary>
    ''' Same value as the dictionary key in OAuthSessionManager.
    ''' </summary>
    Public Property State As String
    Public Property ProviderName As String
    Public Property ProviderId As Integer
    Public Property CodeVerifier As String
    Public Property Status As OAuthSessionStatus
    Public Property AuthorizationCode As String
    Public Property AccessToken As String
    Public Property IdToken As String
    Public Property RefreshToken As String
    ''' <summary>
    ''' Stays Nothing until SetTokens runs.
    ''' </summary>
    Public Property TokenExpiresAt As Date?
    Public Property ErrorMessage As String
    Public Property CreatedAt As DateTime
    Public Property UpdatedAt As DateTime
    Public Property ExpiresAt As DateTime
    ''' <summary>
    ''' OAuthSessionManager never assigns this or the properties after it.
    ''' </summary>
    Public Property Login As LoggedInUserRoleData
    Public Property User As String
    Public Property Email As String
    Public Property Username As String
    Public Property RedirectUri As String
End Class
