' Serves as the shared base for OpenID Connect / OAuth providers. It holds one configuration
' record, one HttpClient, a database handle and a ConfigurationManager that fetches and caches the
' provider's discovery document from the configured URL. Derived classes implement token
' validation and group lookups, and they can build TokenValidationParameters and pass them to
' ValidateTokenWithParameters. That method checks the JWT, pulls identity claims through a chain
' of fallbacks and looks the user up in the logins table. For the code flow, the token endpoint is
' resolved through discovery and form-encoded requests are posted to it. Interface members are
' private wrappers that forward to protected overridables, so callers going through IOAuthProvider
' reach any derived override.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.IdentityModel.Tokens.Jwt
Imports Microsoft.IdentityModel.Tokens
Imports Microsoft.IdentityModel.Protocols
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports Ralvaria.Utilities.modCryptoV1
Imports Ralvaria.Models

''' <summary>
''' Derived classes supply ValidateTokenAsync and the two group lookups, and may override discovery
''' setup, the token endpoint, the code exchange and the refresh.
''' </summary>
Public MustInherit Class BaseOAuthProvider
    Implements IOAuthProvider

#Region "Properties"
    ''' <summary>
    ''' One client is shared by every request this provider makes, so per-call headers belong on the
    ''' request message rather than on DefaultRequestHeaders.
    ''' </summary>
    Protected _httpClient As HttpClient
    ''' <summary>
    ''' Built by InitializeConfigurationManager during construction and used by GetOIDCConfig and
    ''' OIDCConfig.
    ''' </summary>
    Protected _configurationManager As ConfigurationManager(Of OpenIdConnectConfiguration)

    ' The OAuth config data
    Protected ReadOnly _config As OAuthConfigData
    ''' <summary>
    ''' May be Nothing; GetUserLoginInfoByEmail then returns Nothing, and token validation reports
    ''' the user as not found.
    ''' </summary>
    Protected m_db As cDb

#End Region

#Region "Methods"

    ''' <summary>
    ''' _config must be assigned before InitializeConfigurationManager runs, because that method
    ''' reads DiscoveryURL, which comes from _config.
    ''' </summary>
    Protected Sub New(config As OAuthConfigData, db As cDb)
        _config = config
        _httpClient = New HttpClient()
        m_db = db

        ' This call is overridable and runs inside the base constructor. An override therefore
        ' executes before the derived class's own field initializers and constructor body.
        InitializeConfigurationManager()

    End Sub

    ' Abstract method that each provider must implement
    Public MustOverride Function ValidateTokenAsync(accessToken As String) As Task(Of TokenValidationResult) Implements IOAuthProvider.ValidateTokenAsync

    ' Groups
    Public MustOverride Function GetUserGroupsAsync(userId As String, Optional accessToken As String = Nothing) As Task(Of UserGroupsResult) Implements IOAuthProvider.GetUserGroupsAsync
    Public MustOverride Function GetAllGroupsAsync(Optional groupIds As List(Of String) = Nothing, Optional searchFilter As String = Nothing, Optional accessToken As String = Nothing) As Task(Of AllGroupsResult) Implements IOAuthProvider.GetAllGroupsAsync

    ' Properties
    Public ReadOnly Property Id As Integer Implements IOAuthProvider.Id
        Get
            Return _config.id
        End Get
    End Property

    Public ReadOnly Property ProviderName As String Implements IOAuthProvider.ProviderName
        Get
            Return _config.Name
        End Get
    End Property

    Public ReadOnly Property DiscoveryURL As String Implements IOAuthProvider.DiscoveryURL
        Get
            Return _config.discovery_url
        End Get
    End Property

    ' Config
    Public Function GetConfigData() As OAuthConfigData Implements IOAuthProvider.GetConfigData
        Return _config
    End Function

    ''' <summary>
    ''' The getter returns only what the manager has already fetched successfully, so it holds
    ''' nothing until GetConfigurationAsync has succeeded at least once. The setter stores nothing.
    ''' </summary>
    Public Property OIDCConfig As OpenIdConnectConfiguration Implements IOAuthProvider.OIDCConfig
        Get
            Return _configurationManager.LastKnownGoodConfiguration
        End Get
        Set(value As OpenIdConnectConfiguration)
        End Set
    End Property

    ''' <summary>
    ''' The discovery document is refetched automatically every 5 minutes. An explicitly requested
    ''' refresh is honoured at most once per 30 seconds.
    ''' </summary>
    Protected Overridable Sub InitializeConfigurationManager()

        _configurationManager = New ConfigurationManager(Of OpenIdConnectConfiguration)(
             DiscoveryURL,
             New OpenIdConnectConfigurationRetriever(),
             New HttpDocumentRetriever()
         ) With {
             .AutomaticRefreshInterval = TimeSpan.FromMinutes(5),
             .RefreshInterval = TimeSpan.FromSeconds(30)
         }

    End Sub

    ''' <summary>
    ''' Matches the given value against both logins.username and logins.email on non-deleted logins.
    ''' It returns Nothing when there is no database, and a result with Result Nothing when no row
    ''' matches.
    ''' </summary>
    Private Function GetUserLoginInfoByEmail(email As String) As AsyncDBResult
        Dim dbResult As New AsyncDBResult
        ' Nothing here, rather than a failed result, is what the caller treats as "no database".
        If m_db Is Nothing Then Return Nothing

        Try

            If String.IsNullOrWhiteSpace(email) Then
                dbResult.Success = False
                dbResult.ErrorMessage = "Email is empty"
                Return dbResult
            End If

            ' The LEFT JOIN on logins_ntids can yield one row per linked ntid for the same login;
            ' only the first row is used below.
            Dim sSQL = "SELECT " & cAuthHelpers.SQL_USERS_LOGIN_FIELDS() & ",logins_ntids.sid,logins_ntids.ntid" &
                " FROM logins" &
                " INNER JOIN roles ON roles.id = logins.role_id " &
                " LEFT JOIN users ON logins.user_id = users.id  " &
                " LEFT JOIN client_settings r_settings ON roles.client_settings_id = r_settings.id  " &
                " LEFT JOIN logins_ntids on logins_ntids.login_id = logins.id And logins_ntids.deleted_at Is NULL " &
                " WHERE (logins.username = @login Or logins.email = @login) And logins.deleted_at Is NULL"
            ' The address is bound as a parameter rather than concatenated into the SQL text.
            Dim oParms As New List(Of System.Data.Common.DbParameter) From {
                m_db.NewDbParameter("@login", DbType.String, email)
            }

            ' Check if user exists in SQL by login or email
            Dim dt As DataTable = m_db.GetDataTableBySQL(sSQL, oParms, Nothing, Nothing, "")
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' When several rows match, for example a username on one login equal to the email
                ' on another, the first row returned is taken.
                Dim row As DataRow = dt.Rows(0)
                Dim LoginInfo As New LoggedInUserRoleData(row)
                dbResult.Success = True
                dbResult.Result = LoginInfo
                Return dbResult
            End If
        Catch ex As Exception
            ' Query failures are caught and returned in ErrorMessage, so token validation never
            ' sees an exception from the lookup.
            dbResult.Success = False
            dbResult.ErrorMessage = $"Error looking up user by email '{email}': {GetExceptionText(ex, 25)}"
        End Try

        Return dbResult
    End Function

    ''' <summary>
    ''' Never throws for a bad token. Expired, invalid or otherwise failing tokens come back with
    ''' IsValid False and a message. A valid token whose user is not in the database keeps IsValid
    ''' True and carries an ErrorMessage with LoginInfo Nothing, so callers must check both.
    ''' </summary>
    Protected Function ValidateTokenWithParameters(accessToken As String, validationParameters As TokenValidationParameters) As TokenValidationResult

        Dim tokenHandler As New JwtSecurityTokenHandler()
        Dim securityToken As SecurityToken = Nothing
        Dim sErrMsg As String = ""

        Dim _IsValid As Boolean = True
        Dim _Claims As New Dictionary(Of String, String)
        Dim _Email As String = Nothing
        Dim _Username As String = Nothing
        Dim _OID_Guid As String = Nothing
        Dim _loginInfo As AsyncDBResult = Nothing
        Dim _expiresAt As DateTime? = Nothing

        Try

            ' Validate token and extract claims using Microsoft libraries
            Dim claimsPrincipal As System.Security.Claims.ClaimsPrincipal = tokenHandler.ValidateToken(accessToken, validationParameters, securityToken)

            ' Store all claims for provider-specific processing
            For Each claim As Security.Claims.Claim In claimsPrincipal.Claims
                ' Claim types can repeat (for example several role claims); only the first value
                ' of each type is kept in the dictionary.
                If Not _Claims.ContainsKey(claim.Type) Then
                    _Claims.Add(claim.Type, claim.Value)
                End If
            Next

            ' Extract common identity information from JWT claims
            Dim jwtToken As IdentityModel.Tokens.Jwt.JwtSecurityToken = TryCast(securityToken, IdentityModel.Tokens.Jwt.JwtSecurityToken)

            ' The raw token's Claims keep the JWT claim names as issued. The principal's claim
            ' types may be remapped by the handler's inbound claim mapping, so the raw names are
            ' tried here first.
            If jwtToken IsNot Nothing Then

                ' Try multiple email claim types - Microsoft Entra/Azure AD often uses different claims
                Dim emailClaim = jwtToken.Claims.FirstOrDefault(Function(c) c.Type = "email")
                ' Email order is email, then upn, then sub. For a token carrying only upn="a@b"
                ' and sub="xyz", _Email becomes "a@b".
                If emailClaim IsNot Nothing Then
                    _Email = emailClaim.Value
                End If
                If String.IsNullOrWhiteSpace(_Email) Then
                    Dim upnClaim = jwtToken.Claims.FirstOrDefault(Function(c) c.Type = "upn")
                    If upnClaim IsNot Nothing Then
                        _Email = upnClaim.Value
                    End If
                End If

                ' Try multiple user ID claim types for Microsoft Entra/Azure AD
                Dim oidClaim = jwtToken.Claims.FirstOrDefault(Function(c) c.Type = "oid")
                ' The user identifier prefers oid and uses sub only when no oid claim exists at
                ' all.
                If oidClaim IsNot Nothing Then
                    _OID_Guid = oidClaim.Value
                Else
                    Dim subClaim = jwtToken.Claims.FirstOrDefault(Function(c) c.Type = "sub")
                    If subClaim IsNot Nothing Then
                        _OID_Guid = subClaim.Value
                    End If
                End If

                ' If still no email, fall back to the sub claim
                If String.IsNullOrWhiteSpace(_Email) Then
                    Dim subClaim = jwtToken.Claims.FirstOrDefault(Function(c) c.Type = "sub")
                    If subClaim IsNot Nothing Then
                        _Email = subClaim.Value
                    End If
                End If

                ' Extract username claims
                Dim preferredUsernameClaim = jwtToken.Claims.FirstOrDefault(Function(c) c.Type = "preferred_username")
                ' Username order is preferred_username, then unique_name, and finally the email
                ' value (see below).
                If preferredUsernameClaim IsNot Nothing Then
                    _Username = preferredUsernameClaim.Value
                End If
                If String.IsNullOrWhiteSpace(_Username) Then
                    Dim uniqueNameClaim = jwtToken.Claims.FirstOrDefault(Function(c) c.Type = "unique_name")
                    If uniqueNameClaim IsNot Nothing Then
                        _Username = uniqueNameClaim.Value
                    End If
                End If
            End If

            ' If we still don't have an ID, try to get it from the claims principal
            If String.IsNullOrWhiteSpace(_OID_Guid) Then
                ' This repeats the lookups against the principal for tokens whose claims were not
                ' readable as a JwtSecurityToken, or were absent under their raw names.
                _OID_Guid = claimsPrincipal.FindFirst("oid")?.Value
                If String.IsNullOrWhiteSpace(_OID_Guid) Then
                    _OID_Guid = claimsPrincipal.FindFirst("sub")?.Value
                End If
            End If

            ' If we still don't have an email, try from the claims principal
            If String.IsNullOrWhiteSpace(_Email) Then
                _Email = claimsPrincipal.FindFirst("email")?.Value
                If String.IsNullOrWhiteSpace(_Email) Then
                    _Email = claimsPrincipal.FindFirst("upn")?.Value
                End If
                If String.IsNullOrWhiteSpace(_Email) Then
                    _Email = claimsPrincipal.FindFirst("sub")?.Value
                End If
            End If

            ' If we still don't have a username, try from the claims principal
            If String.IsNullOrWhiteSpace(_Username) Then
                _Username = claimsPrincipal.FindFirst("preferred_username")?.Value
                If String.IsNullOrWhiteSpace(_Username) Then
                    _Username = claimsPrincipal.FindFirst("unique_name")?.Value
                End If
            End If

            ' Final fallback for username
            If String.IsNullOrWhiteSpace(_Username) Then
                ' When no name claim exists, the username falls back to whatever identifier ended
                ' up in _Email, which may be the sub value.
                _Username = _Email
            End If

            ' This stays Nothing when the validated token is not a JwtSecurityToken.
            _expiresAt = jwtToken?.ValidTo

            ' Validate this user is setup in our system, if required
            If Not String.IsNullOrWhiteSpace(_Email) Then
                ' The extracted value is looked up as either username or email. When no email-like
                ' claim was found the lookup is skipped, and LoginInfo stays Nothing with no
                ' message.
                _loginInfo = GetUserLoginInfoByEmail(_Email)
                If _loginInfo Is Nothing OrElse _loginInfo.Result Is Nothing Then
                    sErrMsg = $"OAuth user with email '{_Email}' not found in XPressEntry database"
                End If
            End If

        Catch ex As SecurityTokenExpiredException
            ' Expiry is caught before the general SecurityTokenException because it derives from
            ' it; reversing the two Catch blocks would hide this specific message.
            _IsValid = False
            sErrMsg = "Token has expired"
        Catch ex As SecurityTokenException
            _IsValid = False
            sErrMsg = $"Token validation failed: {GetExceptionText(ex, 25)}"
        Catch ex As Exception
            _IsValid = False
            sErrMsg = $"Unexpected error during token validation: {GetExceptionText(ex, 25)}"
        End Try

        ' Claims and identity fields gathered before a failure are still returned alongside
        ' IsValid False.
        Return New TokenValidationResult With {
            .IsValid = _IsValid,
            .Claims = _Claims,
            .User = _OID_Guid,          ' Guid
            .Email = _Email,
            .Username = _Username,
            .ExpiresAt = _expiresAt,
            .LoginInfo = CType(_loginInfo?.Result, LoggedInUserRoleData),
            .ErrorMessage = sErrMsg
        }
    End Function

    ''' <summary>
    ''' Read only by ExchangeCodeForTokensAsync; derived providers can return False so the code
    ''' exchange relies on PKCE without sending the secret.
    ''' </summary>
    Protected Overridable Property IncludeClientSecretForTokens As Boolean = True

#End Region

    ' --------------------------------
    '           CODE EXCHANGE
    ' --------------------------------

    Protected Async Function GetOIDCConfig() As Task(Of OpenIdConnectConfiguration)

        ' Get fresh discovery configuration (cached by ConfigurationManager)
        Return Await _configurationManager.GetConfigurationAsync()

    End Function

    ''' <summary>
    ''' GetOIDCConfig returns the manager's cached document and fetches it when it is missing or
    ''' stale. This wrapper exposes it through the interface.
    ''' </summary>
    Private Function _Get_OIDC_Config() As Task(Of OpenIdConnectConfiguration) Implements IOAuthProvider.GetOIDCConfigAsync

        Return GetOIDCConfig()

    End Function

    ''' <summary>
    '''     Gets the issuer from the OIDC Discovery URL
    ''' </summary>
    Public Async Function GetIssuerFromDiscoveryURLAsync() As Task(Of String)
        ' Resolves to Nothing when the fetch yields no configuration.
        Dim config = Await GetOIDCConfig()
        Return config?.Issuer
    End Function


    ''' <summary>
    ''' Sends one request with its own Authorization and Accept headers. _httpClient is shared by
    ''' lookups that may run at once, so its default headers carry no caller's token.
    ''' </summary>
    Protected Function SendAuthorizedAsync(method As HttpMethod, sUrl As String, sAuthorization As String, Optional content As HttpContent = Nothing) As Task(Of HttpResponseMessage)
        ' The request is built fresh for each call, so concurrent callers cannot see each other's
        ' Authorization values. The response task is returned unawaited for the caller to await.
        Dim request As New HttpRequestMessage(method, sUrl) With {.Content = content}
        ' The value is added without header-format parsing, so a full scheme-and-token string such
        ' as "Bearer abc" is passed through as given.
        request.Headers.TryAddWithoutValidation("Authorization", sAuthorization)
        request.Headers.Add("Accept", "application/json")
        Return _httpClient.SendAsync(request)
    End Function

    ''' <summary>
    ''' By default this is the token_endpoint from discovery; providers whose token URL differs can
    ''' override it.
    ''' </summary>
    Protected Overridable Async Function GetTokenEndpoint() As Task(Of String)

        Dim config = Await GetOIDCConfig()
        Return config.TokenEndpoint

    End Function

    ''' <summary>
    ''' Sends an authorization_code grant with the PKCE code_verifier. On success it returns the
    ''' parsed token fields with Success True; on any failure Success keeps its default and only
    ''' ErrorMessage is filled.
    ''' </summary>
    Protected Overridable Async Function ExchangeCodeForTokensAsync(authCode As String,
                                                                   codeVerifier As String,
                                                                   redirectUri As String) As Task(Of LoginResult)

        Dim newResult As New LoginResult
        Dim sURL As String
        Dim oResponse As HttpResponseMessage
        Dim jsonResponse As JObject = Nothing
        Dim sErrMsg As String = ""

        Try

            sURL = Await GetTokenEndpoint()

            ' Clear and set headers for token request
            _httpClient.DefaultRequestHeaders.Clear()

            ' Exchange authorization code for tokens
            Dim tokenRequest = New Dictionary(Of String, String) From {
                {"grant_type", "authorization_code"},
                {"code", authCode},
                {"redirect_uri", redirectUri},
                {"client_id", _config.client_id},
                {"code_verifier", codeVerifier}
            }

            ' The secret is sent only when the provider allows it and one is configured; a blank
            ' secret means a public client.
            If Me.IncludeClientSecretForTokens AndAlso
                 Not String.IsNullOrWhiteSpace(_config.client_secret) Then
                tokenRequest.Add("client_secret", _config.client_secret)
            End If

            ' Token endpoints expect application/x-www-form-urlencoded bodies, which
            ' FormUrlEncodedContent produces from the pairs.
            Dim tokenContent = New FormUrlEncodedContent(tokenRequest)

            oResponse = Await _httpClient.PostAsync(sURL, tokenContent)
            Dim sResponseText As String = Await oResponse.Content.ReadAsStringAsync()

            If oResponse.IsSuccessStatusCode Then
                ' A successful status with a non-JSON body throws here and is reported through the
                ' Catch as an exchange error.
                jsonResponse = JObject.Parse(sResponseText)

                ' Success
                newResult.Success = True
                newResult.AccessToken = jsonResponse("access_token")?.ToString()
                newResult.IdToken = jsonResponse("id_token")?.ToString()
                newResult.RefreshToken = jsonResponse("refresh_token")?.ToString()
                ' A missing expires_in yields 0, so callers cannot tell "not supplied" from
                ' "expires immediately".
                newResult.ExpiresIn = If(jsonResponse("expires_in") IsNot Nothing, CInt(jsonResponse("expires_in")), 0)
                newResult.TokenType = jsonResponse("token_type")?.ToString()
                newResult.ErrorMessage = sErrMsg
                Return newResult
            Else
                ' The response body is included because token endpoints describe the failure in
                ' their error JSON.
                newResult.ErrorMessage = $"Token exchange failed: {oResponse.StatusCode} - {sResponseText}"
            End If
        Catch ex As Exception
            newResult.ErrorMessage = $"Error exchanging code for tokens: {GetExceptionText(ex, 25)}"
        End Try

        Return newResult

    End Function

    Private Function _Exchange_Code_For_Tokens(authCode As String,
                                               codeVerifier As String,
                                               redirectUri As String) As Task(Of LoginResult) Implements IOAuthProvider.ExchangeCodeForTokensAsync

        Return ExchangeCodeForTokensAsync(authCode, codeVerifier, redirectUri)

    End Function

    ''' <summary>
    ''' Unlike the code exchange, this sends the client secret whenever one is configured and does
    ''' not consult IncludeClientSecretForTokens. Providers may omit refresh_token in the reply, in
    ''' which case RefreshToken comes back Nothing.
    ''' </summary>
    Protected Overridable Async Function RefreshTokenAsync(refreshToken As String) As Task(Of TokenExchangeResult)
        Dim sURL As String
        Dim oResponse As HttpResponseMessage
        Dim bOK As Boolean = False
        Dim jsonResponse As JObject = Nothing
        Dim sErrMsg As String = ""

        Try

            sURL = Await GetTokenEndpoint()

            ' Refresh the access token
            Dim refreshRequest = New Dictionary(Of String, String) From {
                {"grant_type", "refresh_token"},
                {"refresh_token", refreshToken},
                {"client_id", _config.client_id}
            }

            If Not String.IsNullOrWhiteSpace(_config.client_secret) Then
                refreshRequest.Add("client_secret", _config.client_secret)
            End If

            Dim refreshContent = New FormUrlEncodedContent(refreshRequest)
            oResponse = Await _httpClient.PostAsync(sURL, refreshContent)

            Dim responseText As String = Await oResponse.Content.ReadAsStringAsync()

            ' jsonResponse stays Nothing on any failure, so every token field in the result below
            ' is Nothing and ExpiresIn is 0.
            If oResponse.IsSuccessStatusCode Then
                jsonResponse = JObject.Parse(responseText)
                bOK = True
            Else
                sErrMsg = $"Token refresh failed: {oResponse.StatusCode} - {responseText}"
            End If
        Catch ex As Exception
            bOK = False
            sErrMsg = $"Error refreshing token: {GetExceptionText(ex, 25)}"
        End Try

        ' The result is built in one place for both the success and the failure paths; the
        ' null-conditional reads are what keep the failure path from throwing.
        Return New TokenExchangeResult With {
            .Success = bOK,
            .AccessToken = jsonResponse?("access_token")?.ToString(),
            .IdToken = jsonResponse?("id_token")?.ToString(),
            .RefreshToken = jsonResponse?("refresh_token")?.ToString(),
            .ExpiresIn = If(jsonResponse?("expires_in") IsNot Nothing, CInt(jsonResponse("expires_in")), 0),
            .TokenType = jsonResponse?("token_type")?.ToString(),
            .ErrorMessage = sErrMsg
        }

    End Function

    ''' <summary>
    ''' Forwards to the overridable method so that an override in a derived provider is what
    ''' interface callers reach.
    ''' </summary>
    Private Function _RefreshTokenAsync(refreshToken As String) As Task(Of TokenExchangeResult) Implements IOAuthProvider.RefreshTokenAsync
        Return RefreshTokenAsync(refreshToken)
    End Function

End Class
