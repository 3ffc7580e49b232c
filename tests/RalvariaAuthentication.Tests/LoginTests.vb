' Tests the cAuthService grants that need no browser: password login, refresh tokens and client
' credentials, each checked by validating the issued token with JwtService. It also checks an
' external ID token obtained from the OIDC server's authorization code flow with PKCE. Grant fills
' every request field from the same few arguments, so one helper serves all three grant types. All
' tests rely on the shared AuthEnvironment and its seeded login, clients and providers.
Imports System.Net.Http

<Collection("auth")>
Public Class LoginTests
    Private ReadOnly m_env As AuthEnvironment

    Public Sub New(env As AuthEnvironment)
        m_env = env
    End Sub

    Private Shared Function Grant(type As String, Optional user As String = Nothing, Optional pass As String = Nothing, Optional refresh As String = Nothing) As LoginResult
        ' client_id and client_secret reuse user and pass, so a client credentials call gives the
        ' client id as user and the secret as pass.
        Return cAuthService.InitiateOAuthSession(New OAuthInitiateRequest With {.grant_type = type, .username = user, .password = pass, .refresh_token = refresh, .client_id = user, .client_secret = pass})
    End Function

    <Fact>
    Public Sub PasswordLoginIssuesInternalJwtAndRefreshToken()
        Dim r = Grant("password", "alice", "admin-pw")
        Assert.True(r.Success, r.ErrorMessage)
        ' Access tokens last an hour (3600 seconds), and refresh tokens last a day (86400
        ' seconds).
        Assert.Equal(3600, r.ExpiresIn)
        Assert.Equal(86400, r.RefreshExpiresIn)
        Dim v = cAuthService.JwtService.ValidateTokenAsync(r.AccessToken).Result
        Assert.True(v.IsValid, v.ErrorMessage)
        Assert.Equal("alice", v.LoginInfo.username)
        ' The seeded login has role 1, the admin role.
        Assert.True(v.LoginInfo.IsAdmin)

        Assert.False(Grant("password", "alice", "wrong").Success)
        Assert.False(Grant("password", "nobody", "admin-pw").Success)
    End Sub

    <Fact>
    Public Sub RefreshTokenGivesNewAccessTokenAndRefusesAccessTokens()
        Dim login = Grant("password", "alice", "admin-pw")
        Dim r = Grant("refresh_token", refresh:=login.RefreshToken)
        Assert.True(r.Success, r.ErrorMessage)
        Assert.True(cAuthService.JwtService.ValidateTokenAsync(r.AccessToken).Result.IsValid)

        ' An access token given as a refresh token is refused by its type, and in turn the refresh
        ' token does not validate as an access token.
        Dim wrong = Grant("refresh_token", refresh:=login.AccessToken)
        Assert.False(wrong.Success)
        Assert.Equal("Token is not a refresh token", wrong.ErrorMessage)
        Assert.False(cAuthService.JwtService.ValidateTokenAsync(login.RefreshToken).Result.IsValid)
    End Sub

    <Fact>
    Public Sub ClientCredentialsCheckTheBcryptSecretAndRevocation()
        ' The client row holds a $2y$ BCrypt hash of the secret and user_id 1, so the issued token
        ' is for the seeded login.
        Dim r = Grant("client_credentials", AuthEnvironment.ClientId, "client-secret")
        Assert.True(r.Success, r.ErrorMessage)
        Dim v = cAuthService.JwtService.ValidateTokenAsync(r.AccessToken).Result
        Assert.True(v.IsValid, v.ErrorMessage)
        Assert.Equal("alice", v.LoginInfo.username)

        Assert.False(Grant("client_credentials", AuthEnvironment.ClientId, "other").Success)
        ' The revoked client must be refused even with the right secret.
        Assert.False(Grant("client_credentials", AuthEnvironment.RevokedClientId, "client-secret").Success)
        Assert.True(cAuthService.IsClientRevoked(New Guid(AuthEnvironment.RevokedClientId))) ' loaded from oauth_clients at start
    End Sub

    <Fact>
    Public Sub ExternalTokenIsValidatedThroughTheProvidersKeys()
        ' An ID token from the stand-in's authorization code flow, as Okta would issue it.
        Dim idToken = OktaIdToken(AuthEnvironment.OktaClient)
        Dim v = cAuthService.JwtService.ValidateTokenAsync(idToken).Result
        Assert.True(v.IsValid, v.ErrorMessage)
        Assert.Equal("olive@okta.test", v.Email)
        Dim parts = idToken.Split("."c)
        ' Dropping the payload's last two characters and appending AA changes its content but
        ' keeps the old signature, which must then fail to verify.
        Dim forged = parts(0) & "." & parts(1).Substring(0, parts(1).Length - 2) & "AA." & parts(2)
        Assert.False(cAuthService.JwtService.ValidateTokenAsync(forged).Result.IsValid)
        ' The same authorization server's token for another application.
        Assert.False(cAuthService.JwtService.ValidateTokenAsync(OktaIdToken(AuthEnvironment.EntraClient)).Result.IsValid)
    End Sub

    Private Function OktaIdToken(sClient As String) As String
        ' The verifier is 51 characters long, within the length PKCE allows.
        Dim verifier = "v" & New String("x"c, 50)
        ' The S256 challenge is the SHA-256 of the verifier in base64url: padding removed, with +
        ' and / swapped for - and _.
        Dim challenge = Convert.ToBase64String(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.ASCII.GetBytes(verifier))).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        ' Authorize stops at the redirect to the callback, whose query carries the code.
        Dim cb = m_env.Authorize($"{m_env.OidcUrl}/oauth2/default/v1/authorize?client_id={sClient}&redirect_uri=https://client/cb&state=s&code_challenge={challenge}&code_challenge_method=S256")
        Dim code = Web.HttpUtility.ParseQueryString(cb.Query)("code")
        Using http As New HttpClient()
            ' The code is exchanged with the same redirect_uri, client and verifier, and id_token
            ' is read from the JSON reply.
            Dim resp = http.PostAsync($"{m_env.OidcUrl}/oauth2/default/v1/token", New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"grant_type", "authorization_code"}, {"code", code}, {"redirect_uri", "https://client/cb"}, {"client_id", sClient}, {"code_verifier", verifier}})).Result
            Return Newtonsoft.Json.Linq.JObject.Parse(resp.Content.ReadAsStringAsync().Result)("id_token").ToString()
        End Using
    End Function

End Class
