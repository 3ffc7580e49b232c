Imports System.Data.Common
Imports System.DirectoryServices
Imports System.Net.Http
Imports System.Security.Claims
Imports System.Security.Cryptography.X509Certificates
Imports BCrypt.Net
Imports Newtonsoft.Json
Imports Schedule
Imports Ralvaria.Encryption
Imports Ralvaria.Models
Imports Ralvaria.ScheduleTimer
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Public Class cAuthService
    ''' <summary>
    ''' Timer that drives ExecuteOAuthSyncProcessing. CreateSyncTimer creates it, and
    ''' StopOAuthSyncProcessor stops, disposes and clears it under _syncLock.
    ''' </summary>
    Private Shared _syncTimer As Schedule.ScheduleTimer
    ''' <summary>
    ''' Database handle, set only by the four-argument constructor. While it is Nothing the two
    ''' loaders return early, and LogMessage skips the database logger.
    ''' </summary>
    Private Shared m_db As cDb
    Public Shared Event AttemptCreateBaseData(ByRef ld As BaseData, ByRef sErr As String)
    ''' <summary>
    ''' In-memory store of browser login sessions keyed by the OAuth state value. It is shared by
    ''' InitiateOAuthSession, OAuthCallback, ExchangeCodeForTokensAsync and PollOAuthStatus.
    ''' </summary>
    Private Shared ReadOnly _sessionManager As New OAuthSessionManager()
    ''' <summary>
    ''' Revoked client ids mapped to the UTC time they were added here; only key presence is ever
    ''' read. The set is filled from the database by Initialize and by RevokeClientTokens, and
    ''' entries are removed by ClearClientRevocation.
    ''' </summary>
    Private Shared ReadOnly _revokedClients As New Collections.Concurrent.ConcurrentDictionary(Of Guid, DateTime)
    ''' <summary>
    ''' Registry of OAuth provider instances looked up by id. RegisterProvider adds to it,
    ''' ReloadOAuthProviders empties and refills it, and the token exchange and role sync both
    ''' resolve providers here.
    ''' </summary>
    Private Shared ReadOnly _jwtService As New JwtTokenService(Nothing)
    ''' <summary>
    ''' Set inside _initLock once Initialize has run, even if the loaders found no database.
    ''' </summary>
    Private Shared _initialized As Boolean = False
    Private Shared ReadOnly _initLock As New Object()
    ''' <summary>
    ''' When set, LogMessage sends every message here instead of to the database log or the console.
    ''' </summary>
    Protected Shared m_writeLogDelegate As WriteLogDelegate = Nothing
    ''' <summary>
    ''' True while a sync run is active, read and written only under _syncLock, so that overlapping
    ''' timer ticks skip instead of running twice.
    ''' </summary>
    Private Shared _syncInProgress As Boolean = False
    Private Shared ReadOnly _syncLock As New Object()
    ''' <summary>
    ''' Certificate used to initialize InternalJwtTokenService lazily in every token-issuing path.
    ''' When it is Nothing, those paths return a configuration error instead of tokens.
    ''' </summary>
    Private Shared m_cert As X509Certificate2 = Nothing

    ''' <summary>
    ''' Host and port feed only BuildRedirectUri, the fallback used when a session stored no
    ''' redirect URI; the two-argument constructor changes the shared port.
    ''' </summary>
    Private Shared m_serverHost As String = "localhost"
    Private Shared m_serverPort As Integer = 30001

    ''' <summary>
    ''' Runs Initialize without setting a database. _initialized becomes True even though the
    ''' loaders return early, so any later Initialize call skips loading. For providers and
    ''' revocations to load, the first instance created must be the four-argument one.
    ''' </summary>
    Public Sub New()
        Initialize()
    End Sub
    ''' <summary>
    ''' Changes only the shared port used by BuildRedirectUri and does not call Initialize.
    ''' </summary>
    Public Sub New(iPort As Integer, m_bUseHTTPs As Boolean)
        m_serverPort = iPort
    End Sub

    ''' <summary>
    ''' Picks exactly one sink, in this priority: the injected delegate, then the database logger
    ''' once m_db exists, then the console.
    ''' </summary>
    Public Shared Sub LogMessage(sMsg As String, type As LOG_TYPE, source As LOG_SOURCE)
        If m_writeLogDelegate IsNot Nothing Then
            m_writeLogDelegate(sMsg, type, source)
        ElseIf m_db IsNot Nothing Then
            DatabaseLogger.AddToDatabaseLog(sMsg, type, source)
        Else
            Console.WriteLine(sMsg)
        End If
    End Sub

    ''' <summary>
    ''' The order of these steps matters: m_db and m_cert must be set before Initialize, because the
    ''' loaders read m_db and the token paths read m_cert. The LDAP service gets the same database
    ''' handle. The JWT service is initialized eagerly only when a certificate is passed; otherwise
    ''' the token-issuing methods try to initialize it on first use and fail while m_cert is
    ''' Nothing.
    ''' </summary>
    Sub New(Logger As WriteLogDelegate, g_sConn As String, g_iConnType As Integer, cert As X509Certificate2)
        m_writeLogDelegate = Logger
        m_db = New cDb(g_sConn, cDb.GetDbConnNameType(g_iConnType))
        m_cert = cert
        cLDAPService.SetDB(m_db)
        If cert IsNot Nothing Then InternalJwtTokenService.Initialize(cert, Logger, m_db)
        Initialize()
    End Sub

    Private Shared Function BuildRedirectUri() As String
        ' Build the callback URL dynamically based on the server's host and port
        Return $"https://{Ralvaria.Authentication.cAuthService.m_serverHost}:{Ralvaria.Authentication.cAuthService.m_serverPort}/auth/callback"
    End Function

    ''' <summary>
    ''' The lock and flag make concurrent constructors load only once. Providers load before revoked
    ''' clients, and each loader logs and swallows its own failures, so the flag is set even when
    ''' loading failed.
    ''' </summary>
    Public Sub Initialize()
        SyncLock _initLock
            If Not _initialized Then
                LoadOAuthProvidersFromDatabase()
                LoadRevokedClientsFromDatabase()
                _initialized = True
                LogMessage("OAuth Service initialized successfully", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            End If
        End SyncLock
    End Sub

    Private Shared Sub LoadRevokedClientsFromDatabase()
        Try
            If m_db Is Nothing Then Return
            Dim sErr As String = ""
            ' Each id must parse as a Guid. Rows that don't parse are skipped silently, although
            ' the logged count is the total number of rows.
            Dim sSql As String = "SELECT id FROM oauth_clients WHERE revoked = 1"
            Dim dtRevoked As DataTable = m_db.GetDataTableBySQL(sSql, Nothing, Nothing, sErr)
            If dtRevoked IsNot Nothing Then
                For Each row As DataRow In dtRevoked.Rows
                    Dim gParsed As Guid
                    If Guid.TryParse(Convert.ToString(row("id")), gParsed) Then
                        ' TryAdd leaves an existing entry and its timestamp unchanged, so a
                        ' duplicate id is harmless.
                        _revokedClients.TryAdd(gParsed, DateTime.UtcNow)
                    End If
                Next
                If dtRevoked.Rows.Count > 0 Then
                    LogMessage($"Loaded {dtRevoked.Rows.Count} revoked client(s) from database", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
                End If
            End If
        Catch ex As Exception
            LogMessage("Error loading revoked clients: " & GetExceptionText(ex), LOG_TYPE.WARN, LOG_SOURCE.ADM_VB)
        End Try
    End Sub

    Private Shared Sub LoadOAuthProvidersFromDatabase()
        Try
            If m_db Is Nothing Then Return
            Dim sErr As String = ""
            ' Each enabled, non-deleted row becomes an OAuthConfigData and goes through
            ' RegisterProvider. A row rejected there is logged but still counted in the total
            ' logged below.
            Dim sSql As String = "SELECT * FROM oauth_providers WHERE enabled = 1 AND deleted_at IS NULL"
            Dim dtProviders As DataTable = m_db.GetDataTableBySQL(sSql, Nothing, Nothing, sErr)
            If dtProviders IsNot Nothing Then
                For Each row As DataRow In dtProviders.Rows
                    Dim config As New OAuthConfigData(row)
                    RegisterProvider(config)
                Next
                LogMessage($"Loaded {dtProviders.Rows.Count} OAuth provider(s) from database", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            Else
                ' A Nothing table means the query itself failed, so sErr carries the database's
                ' error text.
                LogMessage("No OAuth providers found in database with error: " & sErr, LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            End If
        Catch ex As Exception
            LogMessage("Error loading OAuth providers: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
        End Try
    End Sub

    ''' <summary>
    ''' Unregisters every provider before reloading, so providers that are now disabled or deleted
    ''' in the database drop out of the registry. A later token exchange or sync for a provider id
    ''' that was not reloaded finds no provider and fails.
    ''' </summary>
    Public Shared Sub ReloadOAuthProviders()
        Try
            LogMessage("Reloading OAuth providers from database...", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            For Each provider In _jwtService.GetAllProviders()
                _jwtService.UnregisterProvider(provider.Id)
            Next
            LoadOAuthProvidersFromDatabase()
            For Each provider In _jwtService.GetAllProviders()
                ' Logs the reloaded provider names at debug level, as a check of what the registry
                ' now holds.
                LogMessage(provider.ProviderName, LOG_TYPE.DEBUG, LOG_SOURCE.ADM_VB)
            Next
            LogMessage("OAuth providers reloaded successfully", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
        Catch ex As Exception
            LogMessage("Error reloading OAuth providers: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
        End Try
    End Sub

    Public Shared Sub RegisterProvider(config As OAuthConfigData)
        Try
            Dim provider As IOAuthProvider = Nothing
            ' provider_type picks the implementation: Okta becomes OktaOAuthProvider and AzureAD
            ' becomes EntraIDOAuthProvider. Any other value is logged and not registered, and
            ' exceptions from the constructors are logged with the provider name.
            Select Case config.provider_type
                Case OAuthProviderType.Okta
                    provider = New OktaOAuthProvider(config, m_db)
                Case OAuthProviderType.AzureAD
                    provider = New EntraIDOAuthProvider(config, m_db)
                Case Else
                    LogMessage("Unknown provider type: " & config.provider_type, LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                    Return
            End Select
            If provider IsNot Nothing Then
                _jwtService.RegisterProvider(provider)
                LogMessage($"Registered OAuth provider: {config.Name}", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            End If
        Catch ex As Exception
            LogMessage($"Error registering provider {config.Name}: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
        End Try
    End Sub


    Public Shared Function InitiateOAuthSession(request As OAuthInitiateRequest) As LoginResult
        Try
            If request Is Nothing Then
                Return New LoginResult With {.Success = False, .ErrorMessage = "Request cannot be null"}
            End If
            ' grant_type is compared after ToLower and checked in this order: password,
            ' refresh_token, client_credentials. A blank or unrecognized grant_type falls through
            ' to starting an authorization-code session.
            If Not String.IsNullOrWhiteSpace(request.grant_type) AndAlso request.grant_type.ToLower() = "password" Then
                Return HandleStandardOrLDAPAuthentication(request)
            End If
            If Not String.IsNullOrWhiteSpace(request.grant_type) AndAlso request.grant_type.ToLower() = "refresh_token" Then
                Return HandleRefreshTokenGrant(request)
            End If
            If Not String.IsNullOrWhiteSpace(request.grant_type) AndAlso request.grant_type.ToLower() = "client_credentials" Then
                Return HandleClientCredentialsAuthentication(request)
            End If
            ' Starting a session needs a non-blank state and a positive provider_id. For example,
            ' provider_id 0 returns Re_Authenticate without touching the session store.
            If String.IsNullOrWhiteSpace(request.state) OrElse
               request.provider_id <= 0 Then
                Return New LoginResult With {.Success = False, .Status = ResponseStatus.Re_Authenticate,
                                             .ErrorMessage = "Missing required parameters: state and provider"}
            End If
            Dim config As OAuthConfigData = Nothing
            ' config stays Nothing when no registered provider has this id, and it is passed to
            ' CreateSession as is.
            Dim jwtProvider As IOAuthProvider = JwtService.GetProviderById(request.provider_id)
            If jwtProvider IsNot Nothing Then
                config = jwtProvider.GetConfigData
            End If
            ' CreateSession refuses a blank or already used state, so reusing a state gives
            ' "Failed to create session". The client's redirect_uri is stored on the session, and
            ' ExchangeCodeForTokensAsync prefers it over BuildRedirectUri.
            If _sessionManager.CreateSession(request.state, config, request.code_verifier) Then
                _sessionManager.GetSession(request.state).RedirectUri = request.redirect_uri
                Return New LoginResult With {.Success = True, .Status = ResponseStatus.Okay}
            Else
                Return New LoginResult With {.Success = False, .Status = ResponseStatus.Re_Authenticate,
                                             .ErrorMessage = "Failed to create session"}
            End If
        Catch ex As Exception
            LogMessage("Error in InitiateOAuthSession: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return New LoginResult With {.Success = False, .Status = ResponseStatus.Re_Authenticate,
                                         .ErrorMessage = "Internal server error: " & GetExceptionText(ex)}
        End Try
    End Function

    ''' <summary>
    ''' Tries the local account first, with tokens generated, and falls back to LDAP. Because blank
    ''' usernames and passwords are rejected here, GetXpressEntryLoginInfo's empty-password branch
    ''' is never reached from this path.
    ''' </summary>
    Private Shared Function HandleStandardOrLDAPAuthentication(request As OAuthInitiateRequest) As LoginResult
        Try
            If String.IsNullOrWhiteSpace(request.username) OrElse String.IsNullOrWhiteSpace(request.password) Then
                Return New LoginResult() With {.Success = False, .ErrorMessage = "Missing username or password"}
            End If
            Dim authResult As LoginResult = GetXpressEntryLoginInfo(request.username, request.password, -1, True)
            Dim bLDAP As Boolean
            Dim sErr As String = ""
            If Not authResult.Success OrElse authResult.Login Is Nothing OrElse Not authResult.Login.CanLogin Then
                ' If we get here, we failed to validate the login info.
                authResult = AttemptLDAPLogin(request.username, request.password, bLDAP, sErr)
            End If
            ' The same three conditions are applied to whichever result is current after the
            ' fallback. Every failure gets one generic message, so the caller cannot tell whether
            ' the local check or LDAP rejected it.
            If Not authResult.Success OrElse authResult.Login Is Nothing OrElse Not authResult.Login.CanLogin Then
                LogMessage($"Failed login attempt for username: {request.username}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return New LoginResult With {.Success = False, .ErrorMessage = "Invalid username or password"}
            End If
            LogMessage($"Successful password authentication for user: {authResult.Login.username}", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            Return authResult
        Catch ex As Exception
            LogMessage($"Error in password authentication: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return New LoginResult With {.Success = False, .ErrorMessage = "Authentication failed: " & GetExceptionText(ex)}
        End Try
    End Function

    ''' <summary>
    ''' Validates the refresh token, takes the username from its claims and re-reads the account. A
    ''' success therefore returns a new access token and a new refresh token, built from the current
    ''' role data rather than from the old token.
    ''' </summary>
    Private Shared Function HandleRefreshTokenGrant(request As OAuthInitiateRequest) As LoginResult
        Try
            If String.IsNullOrWhiteSpace(request.refresh_token) Then
                Return New LoginResult() With {.Success = False, .ErrorMessage = "refresh_token is required"}
            End If

            ' Initializes the token service lazily from m_cert, the same way the other
            ' token-issuing paths do.
            If Not InternalJwtTokenService.IsInitialized Then
                If m_cert Is Nothing Then
                    LogMessage("Cannot validate refresh token: No certificate available", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                    Return New LoginResult With {.Success = False, .ErrorMessage = "Service configuration error"}
                End If
                InternalJwtTokenService.Initialize(m_cert, m_writeLogDelegate, m_db)
            End If

            Dim validationResult = InternalJwtTokenService.ValidateRefreshToken(request.refresh_token)

            If Not validationResult.IsValid Then
                LogMessage($"Refresh token validation failed: {validationResult.ErrorMessage}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return New LoginResult With {.Success = False, .ErrorMessage = validationResult.ErrorMessage}
            End If

            Dim sUsername As String = validationResult.Username

            ' A token that validates but carries no username is still refused, because the account
            ' lookup below needs it.
            If String.IsNullOrWhiteSpace(sUsername) Then
                Return New LoginResult With {.Success = False, .ErrorMessage = "Refresh token missing username claim"}
            End If

            ' Re-look up the user to confirm the account is still valid (not disabled/deleted)
            Dim authResult As LoginResult = GetXpressEntryLoginInfo(sUsername, "", -1, True)
            ' The empty password makes GetXpressEntryLoginInfo skip password verification, and
            ' generateToken True makes the returned result carry the fresh token pair.
            If Not authResult.Success OrElse authResult.Login Is Nothing OrElse Not authResult.Login.CanLogin Then
                LogMessage($"Refresh token denied — user no longer valid: {sUsername}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return New LoginResult With {.Success = False, .ErrorMessage = "User account is no longer valid"}
            End If

            LogMessage($"Token refreshed for user: {sUsername}", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            Return authResult

        Catch ex As Exception
            LogMessage($"Error in refresh token grant: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return New LoginResult With {.Success = False, .ErrorMessage = "Token refresh failed: " & GetExceptionText(ex)}
        End Try
    End Function

    ''' <summary>
    ''' Authenticates a machine client against oauth_clients and issues only an access token, with
    ''' no refresh token. The token's identity is the linked user's role data when available, and
    ''' otherwise a synthetic client identity.
    ''' </summary>
    Private Shared Function HandleClientCredentialsAuthentication(request As OAuthInitiateRequest) As LoginResult
        Try
            If String.IsNullOrWhiteSpace(request.client_id) OrElse String.IsNullOrWhiteSpace(request.client_secret) Then
                Return New LoginResult() With {.Success = False, .ErrorMessage = "client_id and client_secret are required"}
            End If

            Dim clientGuid As Guid
            ' client_id must be a Guid because it is bound as a DbType.Guid parameter below; any
            ' other text is refused before any query runs.
            If Not Guid.TryParse(request.client_id, clientGuid) Then
                Return New LoginResult() With {.Success = False, .ErrorMessage = "Invalid client_id format"}
            End If

            If m_db Is Nothing Then
                Return New LoginResult() With {.Success = False, .ErrorMessage = "Database not available"}
            End If

            Dim sErr As String = ""
            Dim sSql As String = "SELECT id, secret, revoked, user_id FROM oauth_clients WHERE id = @client_id"
            Dim plist As New List(Of DbParameter)
            plist.Add(m_db.NewDbParameter("client_id", DbType.Guid, clientGuid))
            Dim dt As DataTable = m_db.GetDataTableBySQL(sSql, plist, Nothing, Nothing, sErr)
            ' If the user_id column doesn't exist yet, fall back
            If dt Is Nothing AndAlso Not String.IsNullOrEmpty(sErr) Then
                ' Matches the error wording of several database engines, retrying without user_id
                ' only when the column is missing. Any other error falls through to the not-found
                ' result.
                Dim sLower = sErr.ToLowerInvariant()
                If sLower.Contains("invalid column name") OrElse sLower.Contains("unknown column") OrElse sLower.Contains("no such column") Then
                    sErr = ""
                    sSql = "SELECT id, secret, revoked FROM oauth_clients WHERE id = @client_id"
                    dt = m_db.GetDataTableBySQL(sSql, plist, Nothing, Nothing, sErr)
                End If
            End If
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                LogMessage($"Client credentials auth failed: client not found ({request.client_id})", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return New LoginResult() With {.Success = False, .ErrorMessage = "Invalid client credentials"}
            End If

            Dim row As DataRow = dt.Rows(0)
            ' Revocation is read from the database row itself, not from _revokedClients.
            Dim isRevoked As Boolean = NullToBoolean(row("revoked"))
            If isRevoked Then
                LogMessage($"Client credentials auth failed: client revoked ({request.client_id})", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return New LoginResult() With {.Success = False, .ErrorMessage = "Invalid client credentials"}
            End If

            ' The not-found, revoked, missing-secret and wrong-secret cases all return the same
            ' "Invalid client credentials" message; only the log shows which one occurred.
            Dim hashedSecret As String = NullToString(row("secret"), "")
            If String.IsNullOrEmpty(hashedSecret) Then
                LogMessage($"Client credentials auth failed: no secret configured ({request.client_id})", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return New LoginResult() With {.Success = False, .ErrorMessage = "Invalid client credentials"}
            End If

            ' -----------------------------------------------------------------
            ' Fix PHP bcrypt prefix: PHP's password_hash() with PASSWORD_BCRYPT
            ' produces $2y$ prefixed hashes.  BCrypt.Net expects $2a$.
            ' Both variants are structurally identical; just swap the prefix
            ' before verification so the PHP-generated seed data works here.
            ' -----------------------------------------------------------------
            Dim bcryptHash As String = hashedSecret
            If bcryptHash.StartsWith("$2y$") Then
                bcryptHash = "$2a$" & bcryptHash.Substring(4)
            End If

            ' The bcrypt hash string carries its own cost and salt, so Verify needs only the
            ' supplied secret and the stored hash.
            If Not BCrypt.Net.BCrypt.Verify(request.client_secret, bcryptHash) Then
                LogMessage($"Client credentials auth failed: invalid secret ({request.client_id})", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return New LoginResult() With {.Success = False, .ErrorMessage = "Invalid client credentials"}
            End If

            ' -----------------------------------------------------------------
            ' Load the associated user from the database and build a real
            ' LoggedInUserRoleData so that permissions flow into the JWT claims.
            ' Clients without a user_id fall back to a synthetic
            ' "client:<id>" identity.
            ' -----------------------------------------------------------------
            Dim userRoleData As New LoggedInUserRoleData()
            ' The default identity uses client_id exactly as the caller typed it, not the parsed
            ' Guid, so the caller's letter case is kept in the token.
            userRoleData.username = "client:" & request.client_id

            Try
                ' row fields already accessed above; check for user_id column
                If dt.Columns.Contains("user_id") Then
                    ' A null user_id becomes -1, and only positive ids are looked up.
                    Dim iUserId As Integer = NullToInteger(row("user_id"), -1)
                    If iUserId > 0 Then
                        ' Look up the username associated with this user_id
                        Dim sUserSql As String = "SELECT username FROM logins WHERE user_id = @user_id AND deleted_at IS NULL"
                        Dim plist2 As New List(Of DbParameter)
                        plist2.Add(m_db.NewDbParameter("user_id", DbType.Int32, iUserId))
                        Dim dt2 As DataTable = m_db.GetDataTableBySQL(sUserSql, plist2, Nothing, Nothing, sErr)
                        If dt2 IsNot Nothing AndAlso dt2.Rows.Count > 0 Then
                            Dim sUsername As String = NullToString(dt2.Rows(0)("username"), "")
                            If Not String.IsNullOrEmpty(sUsername) Then
                                ' generateToken False returns only the role data; the access token
                                ' is built from that data below.
                                Dim userResult As LoginResult = GetXpressEntryLoginInfo(sUsername, "", -1, False)
                                If userResult IsNot Nothing AndAlso userResult.Success AndAlso userResult.Login IsNot Nothing Then
                                    userRoleData = userResult.Login
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Don't fail; fall back to synthetic user data
            End Try

            ' The token service is initialized lazily; without a certificate no token can be
            ' issued.
            If Not InternalJwtTokenService.IsInitialized Then
                If m_cert Is Nothing Then
                    LogMessage("InternalJwtTokenService not initialized — cannot issue JWT", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                    Return New LoginResult() With {.Success = False, .ErrorMessage = "Token service not available"}
                End If
                InternalJwtTokenService.Initialize(m_cert, m_writeLogDelegate, m_db)
            End If

            ' Only an access token is issued here. The result sets no IdToken or RefreshToken, so
            ' this grant cannot be followed by a refresh_token grant.
            Dim accessToken As String = InternalJwtTokenService.GenerateToken(userRoleData)
            Dim expiresIn As Integer = InternalJwtTokenService.GetAccessTokenExpirationSeconds()

            LogMessage($"Client credentials JWT issued for client {request.client_id} (expires_in={expiresIn}s)", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)

            Return New LoginResult() With {
                .Success = True,
                .AccessToken = accessToken,
                .TokenType = "Bearer",
                .ExpiresIn = expiresIn,
                .Login = userRoleData
            }

        Catch ex As Exception
            LogMessage($"Error in client credentials authentication: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return New LoginResult() With {.Success = False, .ErrorMessage = "Authentication failed: " & GetExceptionText(ex)}
        End Try
    End Function

    ''' <summary>
    ''' Marks a client revoked both in memory and in oauth_clients.
    ''' </summary>
    Public Shared Function RevokeClientTokens(clientId As Guid) As Boolean
        Try
            ' The memory entry is added before the UPDATE runs, so it stays in place even when the
            ' method returns False because the database reported an error.
            _revokedClients.TryAdd(clientId, DateTime.UtcNow)
            If m_db IsNot Nothing Then
                Dim sErr As String = ""
                Dim plist As New List(Of DbParameter)
                plist.Add(m_db.NewDbParameter("client_id", DbType.Guid, clientId))
                m_db.ExecuteNonQuery("UPDATE oauth_clients SET revoked = 1 WHERE id = @client_id", plist, sErr)
                If Not String.IsNullOrEmpty(sErr) Then
                    LogMessage("Error revoking client: " & sErr, LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                    Return False
                End If
            End If
            LogMessage($"Client {clientId} revoked", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            Return True
        Catch ex As Exception
            LogMessage("Error revoking client: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads memory only. The set reflects revoked rows loaded at Initialize plus revocations and
    ''' clearances made in this process since then.
    ''' </summary>
    Public Shared Function IsClientRevoked(clientId As Guid) As Boolean
        Return _revokedClients.ContainsKey(clientId)
    End Function

    ''' <summary>
    ''' Removes the client from memory and sets revoked back to 0 in the database; the database
    ''' error text is not checked.
    ''' </summary>
    Public Shared Sub ClearClientRevocation(clientId As Guid)
        Dim ts As DateTime
        _revokedClients.TryRemove(clientId, ts)
        If m_db IsNot Nothing Then
            Dim sErr As String = ""
            Dim plist As New List(Of DbParameter)
            plist.Add(m_db.NewDbParameter("client_id", DbType.Guid, clientId))
            m_db.ExecuteNonQuery("UPDATE oauth_clients SET revoked = 0 WHERE id = @client_id", plist, sErr)
        End If
    End Sub

    ''' <summary>
    ''' bRet ends up equal to the final outcome: True only when LDAP accepted the credentials and
    ''' the login row was created or updated and read back.
    ''' </summary>
    Public Shared Function AttemptLDAPLogin(username As String, password As String, ByRef bRet As Boolean, ByRef sErr As String) As LoginResult
        Dim user As New LDAPUser
        Dim config As New LDAPConfigData
        bRet = cLDAPService.Authenticate(username, password, sErr, user, config)
        If bRet AndAlso user IsNot Nothing AndAlso config IsNot Nothing Then
            ' generateToken True means an LDAP sign-in returns tokens, just like a local one.
            Dim ldapResult As LoginResult = CreateOrUpdateLDAPLogin(user, config, True)
            bRet = ldapResult.Success
            Return ldapResult
        Else
            bRet = False
            Return New LoginResult With {.Success = bRet, .ErrorMessage = "LDAP authentication failed"}
        End If
    End Function

    ''' <summary>
    ''' Handles the provider's redirect back. It rejects the session on a provider error or a
    ''' missing code, otherwise stores the code and starts the token exchange without waiting for
    ''' it.
    ''' </summary>
    Public Shared Sub OAuthCallback(code As String, state As String, [error] As String, errorDescription As String)
        Try
            If String.IsNullOrWhiteSpace(state) Then Return
            If Not String.IsNullOrWhiteSpace([error]) Then
                ' If(errorDescription, [error]) falls back to the error code only when the
                ' description is Nothing; an empty description is stored as empty.
                _sessionManager.RejectSession(state, If(errorDescription, [error]))
                LogMessage($"OAuth callback error for state {state}: {[error]}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return
            End If
            If String.IsNullOrWhiteSpace(code) Then
                _sessionManager.RejectSession(state, "Authorization code not received")
                Return
            End If
            ' Fails when the state is unknown or already expired. On success the session moves to
            ' Pending.
            If _sessionManager.SetAuthorizationCode(state, code) Then
                Dim session = _sessionManager.GetSession(state)
                If session IsNot Nothing Then
                    ' Task.Run lets the callback return immediately, and the client learns the
                    ' outcome through PollOAuthStatus. ExchangeCodeForTokensAsync catches its own
                    ' exceptions and turns them into a rejected session.
                    Task.Run(Async Sub()
                                 Await ExchangeCodeForTokensAsync(state, code, session.CodeVerifier)
                             End Sub)
                End If
                LogMessage($"OAuth callback received for state {state}, starting token exchange", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            Else
                LogMessage($"OAuth callback failed: invalid session for state {state}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            End If
        Catch ex As Exception
            LogMessage("Error in OAuthCallback: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the configuration held by the registered provider, or Nothing when that id is not
    ''' currently registered.
    ''' </summary>
    Private Shared Function GetProviderByID(providerId As Integer) As OAuthConfigData
        Dim provider As IOAuthProvider = _jwtService.GetProviderById(providerId)
        If provider IsNot Nothing Then
            Return provider.GetConfigData()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds or creates the local login for a user authenticated by an OAuth provider, then
    ''' re-reads it through GetXpressEntryLoginInfo. roleId -1 means no role was derived from
    ''' groups, and it leaves an existing role untouched.
    ''' </summary>
    Private Shared Function CreateOrUpdatePlaceholderLogin(validationResult As TokenValidationResult, providerId As Integer, Optional roleId As Integer = -1, Optional generateToken As Boolean = False) As LoginResult
        Try
            If m_db Is Nothing Then Return New LoginResult With {.Success = False, .ErrorMessage = "Database not initialized"}
            ' The token's Username is matched against both username and email, limited to this
            ' provider and to logins that are not soft-deleted. Only the first match is used.
            Dim sql = "SELECT * FROM logins WHERE (username = @username OR email = @username) AND oauth_provider_id = @provider AND deleted_at IS NULL"
            Dim params As New List(Of DbParameter) From {m_db.NewDbParameter("@username", DbType.String, validationResult.Username)}
            params.Add(m_db.NewDbParameter("@provider", DbType.Int32, providerId))
            Dim existingLogin As DataRow = Nothing
            Dim dtResults = m_db.GetDataTableBySQL(sql, params)
            If dtResults IsNot Nothing AndAlso dtResults.Rows.Count > 0 Then
                existingLogin = dtResults.Rows(0)
            End If
            If existingLogin IsNot Nothing Then
                Dim loginId As Integer = NullToInteger(existingLogin("id"), -1)
                Dim updateFields As New List(Of String)()
                Dim updateParams As New List(Of DbParameter)()
                ' For an existing login, only the role (when positive) and oauth_user_id (when
                ' non-blank) are updated. When neither applies, no UPDATE runs and updated_at
                ' stays unchanged.
                If roleId > 0 Then
                    updateFields.Add("role_id = @role_id")
                    updateParams.Add(m_db.NewDbParameter("@role_id", DbType.Int32, roleId))
                End If
                If Not String.IsNullOrWhiteSpace(validationResult.User) Then
                    updateFields.Add("oauth_user_id = @oauth_user_id")
                    updateParams.Add(m_db.NewDbParameter("@oauth_user_id", DbType.String, validationResult.User))
                End If
                If updateFields.Count > 0 Then
                    updateFields.Add("updated_at = CURRENT_TIMESTAMP")
                    updateParams.Add(m_db.NewDbParameter("@id", DbType.Int32, loginId))
                    ' Column names come only from the fixed literals above; every value is bound
                    ' as a parameter.
                    Dim updateSql = $"UPDATE logins SET {String.Join(", ", updateFields)} WHERE id = @id"
                    m_db.ExecuteNonQuery(updateSql, updateParams)
                    Dim updateMsg As String = $"Updated OAuth login {loginId}"
                    If roleId > 0 Then
                        updateMsg &= $" with role ID {roleId}"
                    End If
                    If providerId > 0 Then
                        updateMsg &= $" and provider ID {providerId}"
                    End If
                    If Not String.IsNullOrWhiteSpace(validationResult.User) Then
                        updateMsg &= $" and OAuth user ID {validationResult.User}"
                    End If
                    LogMessage(updateMsg, LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
                End If
                Return GetXpressEntryLoginInfo(validationResult.Username, "", -1, generateToken)
            End If
            ' The new login gets a bcrypt hash of a random Guid's Base64 text. That text is not
            ' returned or stored anywhere else, so no caller of this method knows the password.
            Dim newLoginId As Guid = Guid.NewGuid
            Dim newGuid As String = Convert.ToBase64String(newLoginId.ToByteArray)
            Dim sSalt = cAuthHelpers.CreateSalt(eXPEEncryptionMethod.bcrypt, "")
            Dim sPasswordHash = cAuthHelpers.GetCryptedPassword(sSalt, newGuid, eXPEEncryptionMethod.bcrypt)
            ' The users row is created first because its id goes into logins.user_id; if it fails,
            ' no logins row is written.
            Dim newUserId As Integer = CreateOAuthUserRecord(validationResult)
            If newUserId = -1 Then
                LogMessage($"Failed to create user record for OAuth user {validationResult.Username}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return New LoginResult With {.Success = False, .ErrorMessage = "Failed to create user record"}
            End If
            Dim fields As New List(Of String)()
            Dim values As New List(Of Object)()
            Dim sErr As String = ""
            Dim iNewLoginId As Integer = -1
            fields.Add("username") : values.Add(validationResult.Username)
            fields.Add("email") : values.Add(validationResult.Email)
            fields.Add("password") : values.Add(sPasswordHash)
            fields.Add("salt") : values.Add(sSalt)
            fields.Add("encryption_method") : values.Add(1)
            fields.Add("approved_by") : values.Add(1)
            fields.Add("added_from") : values.Add("OAUTH")
            fields.Add("user_id") : values.Add(newUserId)
            If roleId > 0 Then
                fields.Add("role_id") : values.Add(roleId)
            End If
            fields.Add("oauth_provider_id") : values.Add(providerId)
            ' A blank provider user id is stored as an empty string, which SyncProviderUsers
            ' treats as missing and replaces with email or username.
            fields.Add("oauth_user_id") : values.Add(If(String.IsNullOrWhiteSpace(validationResult.User), "", validationResult.User))
            fields.Add("created_at") : values.Add(DateTime.UtcNow)
            fields.Add("updated_at") : values.Add(DateTime.UtcNow)
            fields.Add("pw_creation_date") : values.Add(DateTime.UtcNow)
            ' InsertRecord returns the new row's id through iNewLoginId, which is used only in the
            ' log messages.
            If m_db.InsertRecord(fields, values, "logins", 0, Nothing, Nothing, sErr, True, iNewLoginId) Then
                If roleId > 0 Then
                    LogMessage($"Created OAuth login for user {validationResult.Username} (ID: {iNewLoginId}, User ID: {newUserId}) with role ID {roleId} and provider ID {providerId}", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
                Else
                    ' A login created without a role is logged at error level so it can be found
                    ' and given a role.
                    LogMessage($"Created placeholder login for OAuth user: {validationResult.Username} (ID: {iNewLoginId}, User ID: {newUserId}) with provider ID {providerId} - no role assigned", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                End If
                Return GetXpressEntryLoginInfo(validationResult.Username, "", -1, generateToken)
            Else
                LogMessage($"Failed to insert OAuth login for user {validationResult.Username}: {sErr}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return New LoginResult With {.Success = False, .ErrorMessage = "Failed to create login: " & sErr}
            End If
        Catch ex As Exception
            LogMessage("Error creating/updating placeholder login: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return New LoginResult With {.Success = False, .ErrorMessage = "Error: " & GetExceptionText(ex)}
        End Try
    End Function

    ''' <summary>
    ''' Inserts a users row holding only names and timestamps, and returns its id, or -1 on any
    ''' failure.
    ''' </summary>
    Private Shared Function CreateOAuthUserRecord(validationResult As TokenValidationResult) As Integer
        Try
            Dim fields As New List(Of String)()
            Dim values As New List(Of Object)()
            Dim sErr As String = ""
            Dim iNewUserId As Integer = -1
            Dim firstName As String = ""
            Dim lastName As String = ""
            ' given_name is preferred over firstName, and family_name over lastName. Whatever is
            ' still empty is filled from the name claim split on spaces. For example, name "A B C"
            ' with no other claims gives first "A" and last "B C".
            If validationResult.Claims IsNot Nothing Then
                If validationResult.Claims.ContainsKey("given_name") Then
                    firstName = validationResult.Claims("given_name")
                ElseIf validationResult.Claims.ContainsKey("firstName") Then
                    firstName = validationResult.Claims("firstName")
                End If
                If validationResult.Claims.ContainsKey("family_name") Then
                    lastName = validationResult.Claims("family_name")
                ElseIf validationResult.Claims.ContainsKey("lastName") Then
                    lastName = validationResult.Claims("lastName")
                End If
                If String.IsNullOrEmpty(firstName) OrElse String.IsNullOrEmpty(lastName) Then
                    If validationResult.Claims.ContainsKey("name") Then
                        Dim fullName As String = validationResult.Claims("name")
                        If Not String.IsNullOrEmpty(fullName) Then
                            Dim nameParts = fullName.Split(" "c)
                            If nameParts.Length > 0 AndAlso String.IsNullOrEmpty(firstName) Then
                                firstName = nameParts(0)
                            End If
                            If nameParts.Length > 1 AndAlso String.IsNullOrEmpty(lastName) Then
                                lastName = String.Join(" ", nameParts.Skip(1))
                            End If
                        End If
                    End If
                End If
            End If
            ' Missing names are stored as empty strings, never as nulls.
            fields.Add("first_name") : values.Add(If(String.IsNullOrEmpty(firstName), "", firstName))
            fields.Add("last_name") : values.Add(If(String.IsNullOrEmpty(lastName), "", lastName))
            fields.Add("created_at") : values.Add(DateTime.UtcNow)
            fields.Add("updated_at") : values.Add(DateTime.UtcNow)
            If m_db.InsertRecord(fields, values, "users", 0, Nothing, Nothing, sErr, True, iNewUserId) Then
                LogMessage($"Created user record for OAuth user {validationResult.Username} (User ID: {iNewUserId}, Name: {firstName} {lastName})", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
                Return iNewUserId
            Else
                LogMessage($"Failed to create user record for OAuth user {validationResult.Username}: {sErr}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return -1
            End If
        Catch ex As Exception
            LogMessage($"Error creating user record for OAuth user: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Finds or creates the local login for a user that LDAP accepted, giving it the
    ''' highest-privilege role mapped from the user's directory groups, then re-reads it, with
    ''' tokens when generateToken is True.
    ''' </summary>
    Private Shared Function CreateOrUpdateLDAPLogin(user As LDAPUser, config As LDAPConfigData, Optional generateToken As Boolean = False) As LoginResult
        Try
            ' No mapped groups leaves roleId at -1.
            Dim roleIds As List(Of Integer) = GetRolesFromLDAPUser(user, config)
            Dim roleId As Integer = -1
            If roleIds.Count > 0 Then
                Dim sErr As String = ""
                ' The ids are Integers taken from the group mappings, so the list renders as
                ' digits, for example "IN (4,9)".
                Dim sSql As String = "SELECT * FROM roles WHERE id IN (" & String.Join(",", roleIds) & ")"
                roleId = GetHighestPrivilegeRoleFromRows(m_db.GetDataRowsBySQL(sSql, Nothing, Nothing, sErr))
            End If
            ' An existing login is matched by email or user principal name within the same LDAP
            ' configuration, ignoring soft-deleted rows.
            Dim sqlCheck As String = "SELECT id FROM logins WHERE (email = @email OR username = @username) AND ldap_config_id = @config AND deleted_at IS NULL"
            Dim paramsCheck As New List(Of DbParameter) From {m_db.NewDbParameter("@email", DbType.String, user.Mail), m_db.NewDbParameter("@username", DbType.String, user.UserPrincipalName), m_db.NewDbParameter("@config", DbType.Int32, config.Id)}
            Dim dataTableExisting As DataTable = m_db.GetDataTableBySQL(sqlCheck, paramsCheck)
            Dim existingLogin As DataRow = Nothing
            If dataTableExisting IsNot Nothing AndAlso dataTableExisting.Rows.Count > 0 Then
                existingLogin = dataTableExisting.Rows(0)
            End If
            If existingLogin IsNot Nothing Then
                Dim loginId As Integer = NullToInteger(existingLogin("id"), -1)
                ' The CASE keeps the current role when -1 is passed, so an LDAP user whose groups
                ' map to no role keeps whatever role the login already had.
                Dim sSql = "UPDATE logins SET ldap_config_id = @ldap_config_id, ldap_info = @ldap_info, role_id = CASE WHEN @role_id > 0 THEN @role_id ELSE role_id END, updated_at = CURRENT_TIMESTAMP WHERE id = @id"
                Dim params As New List(Of DbParameter) From {m_db.NewDbParameter("@ldap_config_id", DbType.Int32, config.Id)}
                ' ldap_info holds the directory object's GUID as text.
                params.Add(m_db.NewDbParameter("@ldap_info", DbType.String, user.GUID.ToString))
                params.Add(m_db.NewDbParameter("@role_id", DbType.Int32, If(roleId > 0, roleId, -1)))
                params.Add(m_db.NewDbParameter("@id", DbType.Int32, loginId))
                m_db.ExecuteNonQuery(sSql, params)
                If roleId > 0 Then
                    LogMessage($"Updated LDAP login {loginId} for user {user.UserPrincipalName} with role ID {roleId}", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
                Else
                    LogMessage($"Updated LDAP login {loginId} for user {user.UserPrincipalName} - no role assigned", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                End If
                Return GetXpressEntryLoginInfo(user.UserPrincipalName, "", -1, generateToken)
            Else
                Dim fields As New List(Of String)()
                Dim values As New List(Of Object)()
                Dim sErr As String = ""
                Dim iNewLoginId As Integer = -1
                ' The users row is created first, and its id links the new login; if it fails, no
                ' login is written.
                Dim userId As Integer = CreateLDAPUserRecord(user)
                If userId = -1 Then
                    LogMessage($"Failed to create user record for LDAP user {user.UserPrincipalName}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                    Return New LoginResult With {.Success = False, .ErrorMessage = "Failed to create user record"}
                End If
                Dim sSalt = cAuthHelpers.CreateSalt(eXPEEncryptionMethod.bcrypt, "")
                ' The stored password is the bcrypt hash of a random Guid's Base64 text, and that
                ' text is not kept anywhere.
                Dim sPasswordHash = cAuthHelpers.GetCryptedPassword(sSalt, Convert.ToBase64String(Guid.NewGuid.ToByteArray), eXPEEncryptionMethod.bcrypt)
                fields.Add("username") : values.Add(user.UserPrincipalName)
                fields.Add("password") : values.Add(sPasswordHash)
                fields.Add("salt") : values.Add(sSalt)
                fields.Add("encryption_method") : values.Add(1)
                fields.Add("email") : values.Add(user.Mail)
                fields.Add("approved_by") : values.Add(1)
                fields.Add("added_from") : values.Add("LDAP")
                fields.Add("ldap_config_id") : values.Add(config.Id)
                fields.Add("ldap_info") : values.Add(user.GUID.ToString)
                If roleId > 0 Then
                    fields.Add("role_id") : values.Add(roleId)
                End If
                fields.Add("user_id") : values.Add(userId)
                fields.Add("created_at") : values.Add(DateTime.UtcNow)
                fields.Add("updated_at") : values.Add(DateTime.UtcNow)
                fields.Add("pw_creation_date") : values.Add(DateTime.UtcNow)
                If m_db.InsertRecord(fields, values, "logins", 0, Nothing, Nothing, sErr, True, iNewLoginId) Then
                    If roleId > 0 Then
                        LogMessage($"Created LDAP login for user {user.UserPrincipalName} (ID: {iNewLoginId}) with role ID {roleId}", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
                    Else
                        LogMessage($"Created LDAP login for user {user.UserPrincipalName} (ID: {iNewLoginId}) - no role assigned", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                    End If
                    Return GetXpressEntryLoginInfo(user.UserPrincipalName, "", -1, generateToken)
                Else
                    LogMessage($"Failed to insert LDAP login for user {user.UserPrincipalName}: {sErr}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                    Return New LoginResult With {.Success = False, .ErrorMessage = "Failed to create LDAP login: " & sErr}
                End If
            End If
        Catch ex As Exception
            LogMessage("Error creating/updating LDAP login: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return New LoginResult With {.Success = False, .ErrorMessage = "Error: " & GetExceptionText(ex)}
        End Try
    End Function

    Private Shared Function CreateLDAPUserRecord(user As LDAPUser) As Integer
        Try
            Dim fields As New List(Of String)()
            Dim values As New List(Of Object)()
            Dim sErr As String = ""
            Dim iNewUserId As Integer = -1
            fields.Add("first_name") : values.Add(user.FirstName)
            fields.Add("last_name") : values.Add(user.LastName)
            fields.Add("created_at") : values.Add(DateTime.UtcNow)
            fields.Add("updated_at") : values.Add(DateTime.UtcNow)
            If Not m_db.InsertRecord(fields, values, "users", 0, Nothing, Nothing, sErr, True, iNewUserId) Then
                LogMessage($"Failed to create user record for LDAP user {user.UserPrincipalName}: {sErr}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return -1
            End If
            Return iNewUserId
        Catch ex As Exception
            LogMessage($"Error creating user record for LDAP user: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Maps each directory group's GUID text through the configuration's group mappings to role
    ''' ids, removing duplicates. Missing mappings, a missing user or missing groups give an empty
    ''' list, which downstream means no role.
    ''' </summary>
    Private Shared Function GetRolesFromLDAPUser(user As LDAPUser, config As LDAPConfigData) As List(Of Integer)
        Dim userGroupIDs As New List(Of Integer)
        Try
            Dim groupMappings = config.GetGroupMappings()
            If groupMappings Is Nothing OrElse groupMappings.Count = 0 Then Return userGroupIDs
            If user Is Nothing OrElse user.AllGroups Is Nothing Then Return userGroupIDs
            For Each group In user.AllGroups
                If Not String.IsNullOrEmpty(group.GUID.ToString) Then
                    If groupMappings.ContainsKey(group.GUID.ToString) Then
                        Dim roleId = groupMappings(group.GUID.ToString)
                        If Not userGroupIDs.Contains(roleId) Then
                            userGroupIDs.Add(roleId)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            LogMessage($"Error getting roles from LDAP user groups: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
        End Try
        Return userGroupIDs
    End Function

    ''' <summary>
    ''' Ranks roles in tiers: admin 3, edit 2, view 1, otherwise 0. For example, rows for a
    ''' view-only role 5 and an editor role 7 return 7. An empty or Nothing collection returns -1.
    ''' </summary>
    Private Shared Function GetHighestPrivilegeRoleFromRows(drcRoles As DataRowCollection) As Integer
        If drcRoles Is Nothing OrElse drcRoles.Count = 0 Then Return -1
        Dim iHighestRoleId As Integer = -1
        Dim iHighestPrivilege As Integer = -1
        For Each dr As DataRow In drcRoles
            Dim role As New RoleData(dr)
            Dim privilegeLevel As Integer = 0
            If role.is_admin Then
                privilegeLevel = 3
            ElseIf role.can_edit_records Then
                privilegeLevel = 2
            ElseIf role.can_view_records Then
                privilegeLevel = 1
            End If
            ' An admin role cannot be outranked, so the first admin row found is returned at once.
            If privilegeLevel = 3 Then
                Return role.id
            End If
            ' The strict comparison keeps the earliest row among roles of equal tier, in the order
            ' the database returned them.
            If privilegeLevel > iHighestPrivilege Then
                iHighestPrivilege = privilegeLevel
                iHighestRoleId = role.id
            End If
        Next
        Return iHighestRoleId
    End Function

    ''' <summary>
    ''' Get available OAuth providers.
    ''' </summary>
    Public Shared Function GetOAuthProviders() As OAuthProvidersResponse
        Try
            ' Only these columns are read. When m_db is Nothing or the query throws, the catch
            ' returns an empty list.
            Dim sSql As String = "SELECT id, name, provider_type, discovery_url, client_id FROM oauth_providers WHERE enabled = 1 AND deleted_at IS NULL"
            Dim sErr As String = "", dt As DataTable = m_db.GetDataTableBySQL(sSql, Nothing, Nothing, sErr)
            Dim providers As New List(Of OAuthProviderInfo)
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    providers.Add(New OAuthProviderInfo() With {.id = NullToInteger(row("id"), -1), .name = NullToString(row("name"), ""), .provider_type = NullToInteger(row("provider_type"), -1), .discovery_url = NullToString(row("discovery_url"), ""), .client_id = NullToString(row("client_id"), "")})
                Next
            End If
            Return New OAuthProvidersResponse() With {.providers = providers}
        Catch ex As Exception
            LogMessage("Error in GetOAuthProviders: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return New OAuthProvidersResponse() With {.providers = New List(Of OAuthProviderInfo)}
        End Try
    End Function


    ''' <summary>
    ''' Translates the session's current status into a LoginResult for a client that is waiting on
    ''' an authorization-code sign-in. An unknown or expired state gives "Session not found",
    ''' because GetSession drops expired sessions.
    ''' </summary>
    Public Shared Function PollOAuthStatus(state As String) As LoginResult
        Dim pollResult As LoginResult = Nothing
        Try
            If String.IsNullOrWhiteSpace(state) Then
                pollResult = New LoginResult With {.Success = False, .Status = ResponseStatus.Re_Authenticate, .ErrorMessage = "Missing state parameter"}
            Else
                Dim session As OAuthSession = _sessionManager.GetSession(state)
                If session Is Nothing Then
                    pollResult = New LoginResult With {.Success = False, .Status = ResponseStatus.Re_Authenticate, .ErrorMessage = "Session not found"}
                Else
                    Select Case session.Status
                        Case OAuthSessionStatus.Approved
                            ' The tokens returned here are the provider's own tokens stored by
                            ' SetTokens, not internally signed ones. Login can be Nothing when the
                            ' login could not be created.
                            pollResult = New LoginResult With {.Success = True, .Status = OAuthSessionStatus.Approved,
                                         .AccessToken = session.AccessToken, .IdToken = session.IdToken,
                                         .RefreshToken = session.RefreshToken, .TokenType = "Bearer",
                                         .Login = session.Login}
                        Case OAuthSessionStatus.Rejected
                            pollResult = New LoginResult With {.Success = False, .Status = OAuthSessionStatus.Rejected,
                                         .ErrorMessage = session.ErrorMessage}
                        Case OAuthSessionStatus.Expired
                            pollResult = New LoginResult With {.Success = False, .Status = OAuthSessionStatus.Expired,
                                         .ErrorMessage = "Session expired"}
                        Case Else
                            ' None or Pending gives Success False with the raw status number,
                            ' meaning the exchange has not finished yet.
                            pollResult = New LoginResult With {.Success = False, .Status = CInt(session.Status)}
                    End Select
                End If
            End If
        Catch ex As Exception
            LogMessage("Error in PollOAuthStatus: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            pollResult = New LoginResult With {.Success = False, .Status = ResponseStatus.Re_Authenticate, .ErrorMessage = "Internal server error"}
        End Try
        Return pollResult
    End Function

    ''' <summary>
    ''' Looks up a login by username or NT id, checks the password when one is given, and builds the
    ''' role data plus, when generateToken is True, an access and refresh token pair.
    ''' </summary>
    Public Shared Function GetXpressEntryLoginInfo(sUserName As String, Optional ByVal sPassword As String = "",
                                                   Optional iProviderId As Integer = -1, Optional generateToken As Boolean = True) As LoginResult
        If String.IsNullOrWhiteSpace(sUserName) Then
            Return New LoginResult With {.Success = False, .ErrorMessage = "Username is required"}
        End If
        Try
            Dim bPassed As Boolean = False
            Dim plist As New List(Of DbParameter)
            plist.Add(m_db.NewDbParameter("login", DbType.String, sUserName))
            ' roles is inner-joined, so a login whose role_id matches no roles row produces no row
            ' and falls through to the invalid-credentials result. users, client settings and NT
            ' ids are left-joined and may be null.
            Dim sSql As String = "SELECT " &
                                 cAuthHelpers.SQL_USERS_LOGIN_FIELDS &
                                 ",logins_ntids.sid,logins_ntids.ntid " &
                                 "FROM logins INNER JOIN roles ON roles.id = logins.role_id " &
                                 " LEFT JOIN users ON logins.user_id = users.id   " &
                                 "LEFT JOIN client_settings r_settings ON roles.client_settings_id = r_settings.id   " &
                                 "LEFT JOIN logins_ntids on logins_ntids.login_id = logins.id And logins_ntids.deleted_at Is NULL  " &
                                 "WHERE (logins.username = @login Or logins_ntids.ntid = @login) And logins.deleted_at Is NULL"
            Dim dt As DataTable = m_db.GetDataTableBySQL(sSql, plist)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Only the first row is used; a login with several active NT ids contributes only
                ' one of them.
                Dim dr As DataRow = dt.Rows(0)
                Dim sNTID As String = NullToString(dr("ntid"), "")
                Dim sSID As String = NullToString(dr("sid"), "")
                Dim encryption_method As eXPEEncryptionMethod = NullToInt(dr("encryption_method"), -1)
                ' There are three ways to pass. An empty password passes without any check, which
                ' the refresh, OAuth and LDAP paths use after verifying the identity elsewhere.
                ' Otherwise the password is checked against the stored hash with the row's
                ' encryption method.
                If String.IsNullOrEmpty(sPassword) Then
                    bPassed = True
                ElseIf cAuthHelpers.VerifyPass(sPassword, dt.Rows(0)("salt").ToString, CStr(dt.Rows(0)("password")), encryption_method) Then
                    bPassed = True
                ElseIf Not String.IsNullOrEmpty(sNTID) AndAlso Not String.IsNullOrEmpty(sSID) AndAlso (sNTID.ToLower = sUserName.ToLower AndAlso sSID.ToLower = sPassword.ToLower) Then
                    bPassed = True
                End If
                If bPassed = True Then
                    Dim sErr As String = ""
                    ' password_expiration_days is read from the settings, defaulting to 0, and
                    ' passed into the role data.
                    Dim userRoleData As New LoggedInUserRoleData(dr, CInt(cSettingsHelper.LoadSettingFromDB("password_expiration_days", 0, m_db, sErr)))
                    Dim accessToken As String = Nothing
                    Dim expiresIn As Integer = 0
                    If generateToken Then
                        ' The token service is initialized lazily; a missing certificate turns a
                        ' passed check into a failure.
                        If Not InternalJwtTokenService.IsInitialized Then
                            If m_cert Is Nothing Then
                                LogMessage("Cannot generate JWT: No certificate available", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                                Return New LoginResult With {.Success = False, .ErrorMessage = "Service configuration error, No certificate."}
                            End If
                            InternalJwtTokenService.Initialize(m_cert, m_writeLogDelegate, m_db)
                        End If
                        accessToken = InternalJwtTokenService.GenerateToken(userRoleData)
                        expiresIn = InternalJwtTokenService.GetAccessTokenExpirationSeconds()
                    End If
                    Dim refreshToken As String = Nothing
                    Dim refreshExpiresIn As Integer = 0
                    If generateToken Then
                        ' The refresh token relies on the initialization done above in the same
                        ' generateToken branch.
                        refreshToken = InternalJwtTokenService.GenerateRefreshToken(userRoleData)
                        refreshExpiresIn = InternalJwtTokenService.GetRefreshTokenExpirationSeconds()
                    End If
                    LogMessage($"New JWT issued for user {sUserName} (expires_in={expiresIn}s)", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
                    ' IdToken is set to the same string as the access token.
                    Return New LoginResult With {.Success = True, .AccessToken = accessToken, .IdToken = accessToken,
                                                 .RefreshToken = refreshToken,
                                                 .TokenType = "Bearer", .ExpiresIn = expiresIn,
                                                 .RefreshExpiresIn = refreshExpiresIn, .Login = userRoleData}
                End If
            End If
            ' An unknown user and a wrong password return the same message.
            Return New LoginResult With {.Success = False, .ErrorMessage = "Invalid username or password"}
        Catch ex As Exception
            LogMessage($"Error in GetXpressEntryLoginInfo: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return New LoginResult With {.Success = False, .ErrorMessage = "Authentication failed: " & GetExceptionText(ex)}
        End Try
    End Function


    Public Shared ReadOnly Property JwtService As JwtTokenService
        Get
            Return _jwtService
        End Get
    End Property

    ''' <summary>
    ''' Translates external group ids into internal role ids through the provider's role mappings,
    ''' removing duplicates. It returns False with sErr when no mappings are configured or none of
    ''' the groups match; lstRoleIds is always reset first.
    ''' </summary>
    Public Shared Function GetRolesFromOAuthUser(config As OAuthConfigData, userGroups As List(Of ExternalGroup), ByRef lstRoleIds As List(Of Integer), ByRef sErr As String) As Boolean
        Try
            lstRoleIds = New List(Of Integer)()
            Dim roleMappings As Dictionary(Of String, Integer) = config.GetRoleMappings()
            If roleMappings Is Nothing OrElse roleMappings.Count = 0 Then
                sErr = "No role mappings configured for provider: " & config.Name
                Return False
            End If
            For Each group As ExternalGroup In userGroups
                If roleMappings.ContainsKey(group.Id) Then
                    Dim internalRoleId As Integer = roleMappings(group.Id)
                    If Not lstRoleIds.Contains(internalRoleId) Then lstRoleIds.Add(internalRoleId)
                End If
            Next
            If lstRoleIds.Count = 0 Then
                sErr = "User is not a member of any mapped groups"
                Return False
            End If
            Return True
        Catch ex As Exception
            sErr = "Error mapping groups to roles: " & GetExceptionText(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the candidate roles and returns the id with the highest CalculatePrivilegeLevel score,
    ''' or -1 with sErr when the list is empty or no rows come back.
    ''' </summary>
    Public Shared Function GetHighestPrivilegeRole(lstRoleIds As List(Of Integer), ByRef sErr As String) As Integer
        Try
            If lstRoleIds Is Nothing OrElse lstRoleIds.Count = 0 Then Return -1
            ' The ids are Integers, so concatenating them is plain digits; soft-deleted roles are
            ' excluded.
            Dim sSql As String = "SELECT * FROM roles WHERE id IN (" & String.Join(",", lstRoleIds) & ") AND deleted_at IS NULL"
            Dim dt As DataTable = m_db.GetDataTableBySQL(sSql)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                sErr = "No valid roles found"
                Return -1
            End If
            Dim highestPrivilegeRole As RoleData = Nothing
            Dim highestPrivilegeLevel As Integer = -1
            For Each dr As DataRow In dt.Rows
                Dim role As New RoleData(dr)
                Dim privilegeLevel = CalculatePrivilegeLevel(role)
                ' The strict comparison keeps the first of several roles with equal scores.
                If privilegeLevel > highestPrivilegeLevel Then
                    highestPrivilegeLevel = privilegeLevel
                    highestPrivilegeRole = role
                End If
            Next
            If highestPrivilegeRole IsNot Nothing Then Return highestPrivilegeRole.id
            Return lstRoleIds(0)
        Catch ex As Exception
            sErr = "Error selecting highest privilege role: " & GetExceptionText(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Weighted score: edit, add and view give 61, while delete and view give 101, so delete
    ''' outranks edit. Admin alone is 1000, which beats any non-admin combination, whose maximum is
    ''' 161.
    ''' </summary>
    Private Shared Function CalculatePrivilegeLevel(role As RoleData) As Integer
        Dim privilegeLevel As Integer = 0
        If role.is_admin Then privilegeLevel += 1000
        If role.can_delete_records Then privilegeLevel += 100
        If role.can_edit_records Then privilegeLevel += 50
        If role.can_add_records Then privilegeLevel += 10
        If role.can_view_records Then privilegeLevel += 1
        Return privilegeLevel
    End Function

    Private Shared Sub CreateSyncTimer(sInterval As String)
        If Not String.IsNullOrEmpty(sInterval) Then
            ' A blank interval creates no timer. The timer is started only when the interval
            ' string parses into a list, with one job per scheduled time.
            _syncTimer = New Schedule.ScheduleTimer
            Dim lstSched As List(Of Schedule.ScheduledTime) = Ralvaria.ScheduleTimer.modSchedule.BuildIntervalFromString(sInterval)
            If lstSched IsNot Nothing Then
                For Each tme As ScheduledTime In lstSched
                    _syncTimer.AddJob(tme, New SyncDelegate(AddressOf ExecuteOAuthSyncProcessing))
                Next
                _syncTimer.Start()
            End If
        End If
    End Sub

    Private Delegate Sub SyncDelegate()

    ''' <summary>
    ''' Stops any existing timer first, so at most one sync schedule is active.
    ''' </summary>
    Public Shared Sub StartOAuthSyncProcessor(interval As String)
        StopOAuthSyncProcessor()
        CreateSyncTimer(interval)
    End Sub

    Public Shared Sub StopOAuthSyncProcessor()
        SyncLock _syncLock
            If _syncTimer IsNot Nothing Then
                _syncTimer.Stop()
                _syncTimer.Dispose()
                _syncTimer = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs in the background after the callback. It exchanges the code, validates the ID token,
    ''' maps groups to a role, creates or updates the local login and marks the session Approved.
    ''' Each failure before that marks it Rejected with a reason the poller can read.
    ''' </summary>
    Private Shared Async Function ExchangeCodeForTokensAsync(state As String, code As String, codeVerifier As String) As Task(Of LoginResult)
        Try
            Dim session As OAuthSession = _sessionManager.GetSession(state)
            If session Is Nothing Then Return Nothing
            ' The configuration supplies the role mappings used below; it is Nothing when the
            ' provider is not registered, which the check on the next lookup catches.
            Dim config As OAuthConfigData = GetProviderByID(session.ProviderId)
            Dim jwtProvider As IOAuthProvider = _jwtService.GetProviderById(session.ProviderId)
            If jwtProvider Is Nothing Then
                _sessionManager.RejectSession(state, "OAuth provider not initialized")
                Return Nothing
            End If
            ' If() falls back only when the stored URI is Nothing, so a client that sent none gets
            ' the URI built from the server host and port.
            Dim redirectUri As String = If(session.RedirectUri, BuildRedirectUri())
            Dim tokenResult As LoginResult = Await jwtProvider.ExchangeCodeForTokensAsync(code, codeVerifier, redirectUri)
            If Not tokenResult.Success Then
                _sessionManager.RejectSession(state, "Token exchange failed: " & tokenResult.ErrorMessage)
                Return Nothing
            End If
            Dim validationResult As TokenValidationResult = Await jwtProvider.ValidateTokenAsync(tokenResult.IdToken)
            If Not validationResult.IsValid Then
                _sessionManager.RejectSession(state, "Token validation failed: " & validationResult.ErrorMessage)
                Return Nothing
            End If
            ' roleId stays -1 unless groups were fetched and mapped. A group lookup failure is
            ' logged but does not stop the sign-in.
            Dim roleId As Integer = -1
            Dim userGroupsResult As UserGroupsResult = Await jwtProvider.GetUserGroupsAsync(validationResult.User, tokenResult.AccessToken)
            If userGroupsResult.Success AndAlso userGroupsResult.Groups IsNot Nothing AndAlso userGroupsResult.Groups.Count > 0 Then
                Dim lstRoleIds As New List(Of Integer)
                Dim sErr As String = ""
                If GetRolesFromOAuthUser(config, userGroupsResult.Groups, lstRoleIds, sErr) Then
                    roleId = GetHighestPrivilegeRole(lstRoleIds, sErr)
                    LogMessage($"Assigned role ID {roleId} to OAuth user {validationResult.Username} based on group membership", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
                Else
                    LogMessage($"Failed to map groups to roles for OAuth user {validationResult.Username}: {sErr}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                End If
            ElseIf Not userGroupsResult.Success Then
                LogMessage($"Failed to retrieve groups for OAuth user {validationResult.Username}: {userGroupsResult.ErrorMessage}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Else
                LogMessage($"No groups found for OAuth user {validationResult.Username}, no role assigned", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            End If
            ' These are set before SetTokens, so a poller that sees Approved also sees the user
            ' fields and Login.
            session.User = validationResult.User
            session.Email = validationResult.Email
            session.Username = validationResult.Username
            ' generateToken False means no internal JWT is made here; the client receives the
            ' provider's tokens through the session.
            Dim placeholderResult As LoginResult = CreateOrUpdatePlaceholderLogin(validationResult, jwtProvider.Id, roleId, False)
            If placeholderResult.Success AndAlso placeholderResult.Login IsNot Nothing Then
                session.Login = placeholderResult.Login
            End If
            ' The session is marked Approved even when the login could not be created, in which
            ' case a poll returns Success with Login Nothing.
            _sessionManager.SetTokens(state, tokenResult.AccessToken, tokenResult.IdToken, tokenResult.RefreshToken, tokenResult.ExpiresIn)
            Return placeholderResult
        Catch ex As Exception
            ' Only ex.Message reaches the session, where pollers can read it; the full exception
            ' text goes to the log.
            _sessionManager.RejectSession(state, "Error during token exchange: " & ex.Message)
            LogMessage("Error exchanging tokens: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a fresh provider instance from the current database row instead of using the
    ''' registry, so it also works for providers that are not registered. Only the id of the passed
    ''' configuration is used.
    ''' </summary>
    Public Shared Async Function GetOAuthProviderGroupsAsync(provider As OAuthConfigData, Optional groupIds As List(Of String) = Nothing,
                                                               Optional searchFilter As String = Nothing) As Task(Of OAuthGroupsResult)
        Try
            Dim sSql As String = "SELECT * FROM oauth_providers WHERE id = @id AND deleted_at IS NULL"
            Dim params As New List(Of DbParameter) From {m_db.NewDbParameter("@id", DbType.Int32, provider.id)}
            Dim dt As DataTable = m_db.GetDataTableBySQL(sSql, params)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return New OAuthGroupsResult() With {.Success = False, .ErrorMessage = "OAuth provider not found"}
            Dim config As New OAuthConfigData(dt.Rows(0))
            Dim providerInstance As IOAuthProvider = Nothing
            Select Case config.provider_type
                Case OAuthProviderType.Okta : providerInstance = New OktaOAuthProvider(config, m_db)
                Case OAuthProviderType.AzureAD : providerInstance = New EntraIDOAuthProvider(config, m_db)
                Case Else : Return New OAuthGroupsResult() With {.Success = False, .ErrorMessage = "Unknown provider type"}
            End Select
            Dim groupsResult = Await providerInstance.GetAllGroupsAsync(groupIds, searchFilter, Nothing)
            If groupsResult.Success Then
                Dim groupInfoList As New List(Of OAuthGroupInfo)
                For Each group In groupsResult.Groups
                    groupInfoList.Add(New OAuthGroupInfo() With {.Id = group.Id, .DisplayName = group.DisplayName, .Description = group.Description})
                Next
                Return New OAuthGroupsResult() With {.Success = True, .Groups = groupInfoList}
            Else
                Return New OAuthGroupsResult() With {.Success = False, .ErrorMessage = groupsResult.ErrorMessage}
            End If
        Catch ex As Exception
            LogMessage($"Error getting OAuth provider groups: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return New OAuthGroupsResult() With {.Success = False, .ErrorMessage = "Error: " & GetExceptionText(ex)}
        End Try
    End Function

    ''' <summary>
    ''' Async Sub so the timer can call it directly. Await is not allowed inside SyncLock, so the
    ''' lock only guards the in-progress flag and overlapping runs return at once.
    ''' </summary>
    Private Shared Async Sub ExecuteOAuthSyncProcessing()
        SyncLock _syncLock
            If _syncInProgress Then Return
            _syncInProgress = True
        End SyncLock
        Try
            LogMessage("Starting OAuth synchronization...", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            Dim sSql As String = "SELECT * FROM oauth_providers WHERE enabled = 1 AND deleted_at IS NULL"
            Dim sErr As String = ""
            Dim dt As DataTable = m_db.GetDataTableBySQL(sSql, Nothing, Nothing, sErr)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    ' Providers are synced one after another, each awaited before the next starts.
                    Await SyncProviderUsers(New OAuthConfigData(row))
                Next
            End If
            LogMessage("OAuth user synchronization completed", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
        Catch ex As Exception
            LogMessage("Error during OAuth synchronization: " & GetExceptionText(ex), LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
        Finally
            SyncLock _syncLock
                _syncInProgress = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the role of each login tied to this provider from the provider's current group
    ''' membership.
    ''' </summary>
    Public Shared Async Function SyncProviderUsers(config As OAuthConfigData) As Task(Of Boolean)
        Try
            ' Only registered providers can be synced; a provider missing from the registry
            ' returns False.
            Dim providerInstance = _jwtService.GetProviderById(config.id)
            If providerInstance Is Nothing Then
                LogMessage($"Provider not found for {config.Name}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                Return False
            End If
            LogMessage($"Synchronizing users for provider: {config.Name}", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            Dim sSql As String = "SELECT id, username, email, oauth_user_id FROM logins WHERE oauth_provider_id = @provider_id AND deleted_at IS NULL"
            Dim params As New List(Of DbParameter) From {m_db.NewDbParameter("@provider_id", DbType.Int32, config.id)}
            Dim dt As DataTable = m_db.GetDataTableBySQL(sSql, params)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                LogMessage($"No users found for provider {config.Name}", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
                Return True
            End If
            Dim iUpdated As Integer = 0
            Dim iErrors As Integer = 0
            For Each dr As DataRow In dt.Rows
                Dim iLoginId As Integer = NullToInteger(dr("id"), -1)
                Dim sUsername As String = NullToString(dr("username"), "")
                Dim sEmail As String = NullToString(dr("email"), "")
                Dim sOAuthUserId As String = NullToString(dr("oauth_user_id"), "")
                Try
                    ' Prefers the stored provider user id, then email, then username; a row with
                    ' none of the three is skipped.
                    Dim userIdentifier As String = sOAuthUserId
                    If String.IsNullOrEmpty(userIdentifier) Then
                        If Not String.IsNullOrEmpty(sEmail) Then
                            userIdentifier = sEmail
                        ElseIf Not String.IsNullOrEmpty(sUsername) Then
                            userIdentifier = sUsername
                        Else
                            LogMessage($"Skipping login ID {iLoginId} - no oauth_user_id, email, or username", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                            Continue For
                        End If
                        LogMessage($"Warning: Using fallback identifier for login ID {iLoginId} - consider re-authenticating user to store oauth_user_id", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                    End If
                    ' No user access token is passed here, unlike the sign-in exchange.
                    Dim groupsResult = Await providerInstance.GetUserGroupsAsync(userIdentifier, Nothing)
                    If Not groupsResult.Success Then
                        LogMessage($"Failed to get groups for user {sUsername}: {groupsResult.ErrorMessage}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                        iErrors += 1
                        Continue For
                    End If
                    Dim newRoleId As Integer = -1
                    If groupsResult.Groups IsNot Nothing AndAlso groupsResult.Groups.Count > 0 Then
                        Dim lstRoleIds As New List(Of Integer)
                        Dim sErr As String = ""
                        If GetRolesFromOAuthUser(config, groupsResult.Groups, lstRoleIds, sErr) Then newRoleId = GetHighestPrivilegeRole(lstRoleIds, sErr)
                    End If
                    ' Only a positive role is written. Users whose groups map to nothing keep
                    ' their current role, and a failure for one user is counted while the loop
                    ' continues.
                    If newRoleId > 0 Then
                        Dim sUpdateSQL As String = "UPDATE logins SET role_id = @role_id, updated_at = CURRENT_TIMESTAMP WHERE id = @id"
                        Dim updateParams As New List(Of DbParameter) From {m_db.NewDbParameter("@role_id", DbType.Int32, newRoleId), m_db.NewDbParameter("@id", DbType.Int32, iLoginId)}
                        m_db.ExecuteNonQuery(sUpdateSQL, updateParams)
                        iUpdated += 1
                        LogMessage($"Updated role for user {sUsername} (login ID: {iLoginId}) to role ID {newRoleId}", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
                    End If
                Catch ex As Exception
                    LogMessage($"Error syncing user {sUsername}: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
                    iErrors += 1
                End Try
            Next
            LogMessage($"Sync complete for {config.Name}: {iUpdated} users updated, {iErrors} errors", LOG_TYPE.INFORMATION, LOG_SOURCE.ADM_VB)
            ' Returns True even when some users failed; False means the provider was missing or
            ' the whole run threw.
            Return True
        Catch ex As Exception
            LogMessage($"Error syncing provider {config.Name}: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Awaits SyncProviderUsers for one provider and turns any exception into False.
    ''' </summary>
    Public Shared Async Function SyncOAuthProvider(config As OAuthConfigData) As Task(Of Boolean)
        Try
            Dim result As Boolean = Await SyncProviderUsers(config)
            Return result
        Catch ex As Exception
            LogMessage($"Error in SyncOAuthProvider: {GetExceptionText(ex)}", LOG_TYPE.ERR, LOG_SOURCE.ADM_VB)
            Return False
        End Try
    End Function

End Class
