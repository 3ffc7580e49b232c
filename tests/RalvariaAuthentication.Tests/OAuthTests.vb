' Drives the browser-based OAuth login through cAuthService against the OIDC server, along with
' provider management: listing and reloading providers, reading directory groups, syncing roles,
' and exporting and importing provider settings. OAuthLogin keeps the order the service needs.
' InitiateOAuthSession registers the state and PKCE verifier, the provider page is followed to its
' redirect, OAuthCallback hands back code and state, and PollOAuthStatus is polled until the
' status reaches 2. The remaining tests check role mapping from Okta and Entra groups, rejected
' callbacks, scheduled sync and ProviderImportExport round trips.
Imports System.Security.Cryptography

<Collection("auth")>
Public Class OAuthTests
    Private ReadOnly m_env As AuthEnvironment

    Public Sub New(env As AuthEnvironment)
        m_env = env
    End Sub

    ''' <summary>
    ''' The OAuth login as the guard client and the service run it: initiate (state, PKCE), the
    ''' provider's sign-in page, the callback to the service, then polling until the session ends.
    ''' </summary>
    Private Function OAuthLogin(providerId As Integer, authorizeBase As String, clientId As String, loginHint As String) As LoginResult
        ' The GUID's 16 bytes give 22 base64 characters once padding is trimmed, and the
        ' 26-character suffix brings the verifier to 48 characters.
        Dim verifier = Convert.ToBase64String(Guid.NewGuid().ToByteArray()).TrimEnd("="c) & "-verifier-of-enough-length"
        Dim challenge = Convert.ToBase64String(SHA256.Create().ComputeHash(Text.Encoding.ASCII.GetBytes(verifier))).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        ' The state ties the provider redirect, the callback and the polling to one session.
        Dim state = Guid.NewGuid().ToString("N")
        ' The guard client's own host name for the service, not the service's "localhost".
        Dim redirect = "https://guard-pc.xpe.test:30001/auth/callback"
        ' Only the verifier goes to the service; the provider gets the challenge derived from it,
        ' and the two must match when the code is exchanged.
        Dim init = cAuthService.InitiateOAuthSession(New OAuthInitiateRequest With {.state = state, .provider_id = providerId, .code_verifier = verifier, .redirect_uri = redirect})
        Assert.True(init.Success, init.ErrorMessage)
        ' The redirect URI is escaped as a query value, and login_hint picks the user the provider
        ' signs in, which the tests then expect as the username.
        Dim cb = m_env.Authorize($"{authorizeBase}?client_id={clientId}&redirect_uri={Uri.EscapeDataString(redirect)}&response_type=code&state={state}&code_challenge={challenge}&code_challenge_method=S256&login_hint={loginHint}")
        Dim q = Web.HttpUtility.ParseQueryString(cb.Query)
        ' The error arguments are Nothing for a successful sign-in.
        cAuthService.OAuthCallback(q("code"), q("state"), Nothing, Nothing)
        Dim r As LoginResult = Nothing
        WaitFor(Function()
                                    r = cAuthService.PollOAuthStatus(state)
                                    ' Polling continues while the status stays below 2.
                                    Return r.Status >= 2
                                End Function)
        Return r
    End Function

    <Fact>
    Public Sub OktaLoginMapsGroupsToTheHighestRoleAndWorksAgainForTheSameUser()
        ' The second pass signs the same user in again; afterwards exactly one login row must
        ' exist for that username.
        For i = 1 To 2
            Dim r = OAuthLogin(1, m_env.OidcUrl & "/oauth2/default/v1/authorize", AuthEnvironment.OktaClient, "olive@okta.test")
            Assert.True(r.Success, r.ErrorMessage)
            Assert.Equal(CInt(OAuthSessionStatus.Approved), r.Status)
            Assert.NotNull(r.Login)
            Assert.Equal("olive@okta.test", r.Login.username)
            Assert.True(r.Login.IsAdmin) ' 00g-admins maps to role 1, above 00g-guards' role 2
        Next
        Assert.Equal(1, m_env.Sql("SELECT id FROM logins WHERE username = 'olive@okta.test'").Rows.Count)
    End Sub

    <Fact>
    Public Sub EntraLoginReadsGroupsFromGraph()
        Dim r = OAuthLogin(2, $"{m_env.OidcUrl}/{AuthEnvironment.EntraTenant}/oauth2/v2.0/authorize", AuthEnvironment.EntraClient, "erin@entra.test")
        Assert.True(r.Success, r.ErrorMessage)
        Assert.Equal("erin@entra.test", r.Login.username)
        ' Entra groups are read through the Graph URL set to the OIDC server, and the one mapped
        ' group gives role 2, not admin.
        Assert.False(r.Login.IsAdmin)
        Dim row = m_env.Sql("SELECT role_id, oauth_user_id, added_from FROM logins WHERE username = 'erin@entra.test'").Rows(0)
        Assert.Equal(2, CInt(row("role_id")))
        ' oauth_user_id holds the provider's own user id, not the username.
        Assert.Equal("2b7a9e41-0c3d-4f5e-8a6b-7c8d9e0f1a2b", CStr(row("oauth_user_id")))
    End Sub

    <Fact>
    Public Sub CallbackWithErrorOrUnknownStateRejects()
        Dim state = Guid.NewGuid().ToString("N")
        Assert.True(cAuthService.InitiateOAuthSession(New OAuthInitiateRequest With {.state = state, .provider_id = 1, .code_verifier = "v"}).Success)
        ' An error from the provider rejects the session, and its description becomes the poll's
        ' ErrorMessage.
        cAuthService.OAuthCallback(Nothing, state, "access_denied", "User cancelled")
        Dim r = cAuthService.PollOAuthStatus(state)
        Assert.Equal(CInt(OAuthSessionStatus.Rejected), r.Status)
        Assert.Equal("User cancelled", r.ErrorMessage)
        ' A state that was never initiated returns Re_Authenticate.
        Assert.Equal(CInt(ResponseStatus.Re_Authenticate), cAuthService.PollOAuthStatus("unknown").Status)
    End Sub

    <Fact>
    Public Sub ProvidersRegisterReloadListGroupsAndSync()
        ' Reload registers providers 1 and 2 but not provider 3, which was seeded without a type.
        cAuthService.ReloadOAuthProviders()
        Assert.Equal({1, 2}, cAuthService.JwtService.GetAllProviders().Select(Function(p) p.Id).OrderBy(Function(i) i).ToArray())
        Dim listed = cAuthService.GetOAuthProviders().providers
        ' GetOAuthProviders lists all three, with provider 3 showing type -1.
        Assert.Equal({1, 2, -1}, listed.OrderBy(Function(p) p.id).Select(Function(p) p.provider_type).ToArray())
        Assert.Equal(m_env.OidcUrl & "/oauth2/default/.well-known/openid-configuration", listed.First(Function(p) p.id = 1).discovery_url)

        Dim okta = cAuthService.JwtService.GetProviderById(1).GetConfigData()
        Dim entra = cAuthService.JwtService.GetProviderById(2).GetConfigData()
        ' With no id list and no search text, all three groups come back in this order.
        Dim groups = cAuthService.GetOAuthProviderGroupsAsync(okta).Result
        Assert.True(groups.Success, groups.ErrorMessage)
        Assert.Equal({"XPE Admins", "XPE Guards", "Entra Guards"}, groups.Groups.Select(Function(g) g.DisplayName).ToArray())
        ' Lookup by id returns only the groups found; the unknown id is skipped without failing
        ' the call.
        Dim some = cAuthService.GetOAuthProviderGroupsAsync(entra, New List(Of String) From {"6f0d2c57-8a3e-4c51-9d0a-1b2c3d4e5f60", "missing"}).Result
        Assert.Equal({"Entra Guards"}, some.Groups.Select(Function(g) g.DisplayName).ToArray())
        ' The search text xpe matches both names containing XPE, so case is ignored.
        Assert.Equal({"XPE Admins", "XPE Guards"}, cAuthService.GetOAuthProviderGroupsAsync(entra, Nothing, "xpe").Result.Groups.Select(Function(g) g.DisplayName).ToArray())

        ' Sync puts the role the directory's groups give back on a login whose role was changed.
        m_env.Sql("INSERT INTO logins(username, role_id, oauth_provider_id, oauth_user_id) VALUES ('olive.sync', 3, 1, '00u-olive')")
        ' The login was given role 3, and the sync sets it back to role 1 from the directory
        ' groups of its oauth_user_id.
        Assert.True(cAuthService.SyncOAuthProvider(okta).Result)
        Assert.Equal(1, CInt(m_env.Sql("SELECT role_id FROM logins WHERE username = 'olive.sync'").Rows(0)(0)))
        ' The same through the scheduled sync of every enabled provider.
        m_env.Sql("UPDATE logins SET role_id = 3 WHERE username = 'olive.sync'")
        ' The schedule BySecond;1 is passed so the sync comes round within the wait's limit of 15.
        ' Finally stops the processor even when the wait fails, so it cannot keep running into
        ' other tests.
        cAuthService.StartOAuthSyncProcessor("BySecond;1")
        Try
            WaitFor(Function() CInt(m_env.Sql("SELECT role_id FROM logins WHERE username = 'olive.sync'").Rows(0)(0)) = 1, 15)
        Finally
            cAuthService.StopOAuthSyncProcessor()
        End Try
    End Sub

    <Fact>
    Public Sub ProvidersExportAndImportSingleBatchSanitizedAndFromDiscovery()
        Dim okta = New OAuthConfigData With {.Name = "Okta", .provider_type = 1, .discovery_url = "https://o/.well-known/openid-configuration", .client_id = "c1", .client_secret = "s1"}
        Dim entra = New OAuthConfigData With {.Name = "Entra", .provider_type = 2, .discovery_url = "https://e/.well-known/openid-configuration", .client_id = "c2"}
        Dim one = ProviderImportExport.ExportProvider(okta)
        Assert.Equal("single", ProviderImportExport.DetectExportType(one))
        Dim back = ProviderImportExport.ImportProvider(one)
        ' The single round trip must keep every field, the secret included.
        Assert.Equal({"Okta", "1", okta.discovery_url, "c1", "s1"}, {back.Name, CStr(back.provider_type), back.discovery_url, back.client_id, back.client_secret})

        Dim batch = ProviderImportExport.ExportProviders(New List(Of OAuthConfigData) From {okta, entra})
        Assert.Equal("batch", ProviderImportExport.DetectExportType(batch))
        Dim list = ProviderImportExport.ImportProviders(batch)
        Assert.Equal({1, 2}, list.Select(Function(c) c.provider_type).ToArray())
        ' Imported ids come back numbered 0 and 1 by position, whatever ids the exported providers
        ' had.
        Assert.Equal({0, 1}, list.Select(Function(c) c.id).ToArray())
        Dim errors As List(Of String) = Nothing
        Assert.True(ProviderImportExport.ValidateProvider(list(1), errors))
        Assert.False(ProviderImportExport.ValidateProvider(New OAuthConfigData With {.provider_type = 0}, errors))
        ' ValidateProvider fills the errors list, which starts as Nothing; an empty provider of
        ' type 0 yields four errors.
        Assert.Equal(4, errors.Count)

        ' Sanitized exports drop the secret, and the batch form shows [REDACTED] in its place.
        Assert.DoesNotContain("s1", ProviderImportExport.ExportProviderSanitized(okta))
        Assert.Contains("[REDACTED]", ProviderImportExport.ExportProvidersSanitized(New List(Of OAuthConfigData) From {okta, entra}))
        ' A JSON array of one number is neither the single nor the batch form.
        Assert.Equal("invalid", ProviderImportExport.DetectExportType("[1]"))

        ' Given only the issuer base, the import finds the .well-known discovery document under it
        ' and detects type 1.
        Dim found = ProviderImportExport.ImportFromDiscoveryUrlAsync(m_env.OidcUrl & "/oauth2/default/", "From discovery", "c3", "s3").Result
        Assert.Equal(m_env.OidcUrl & "/oauth2/default/.well-known/openid-configuration", found.discovery_url)
        Assert.Equal(1, found.provider_type)
        ' Nothing listens on a freshly freed port, so the import fails. Result wraps the failure
        ' in an AggregateException, whose inner message is checked.
        Dim ex = Assert.Throws(Of AggregateException)(Function() ProviderImportExport.ImportFromDiscoveryUrlAsync($"https://127.0.0.1:{FreePort()}", "x", "c", "s").Result)
        Assert.Contains("Failed to import from discovery URL", ex.InnerException.Message)
    End Sub

End Class
