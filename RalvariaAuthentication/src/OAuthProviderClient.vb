' Runs a desktop sign-in against an OpenID Connect provider using the authorization code flow with
' PKCE. A backend service, not this client, receives the provider's callback and exchanges the
' code. LoginAsync drives the sequence: it loads and caches the provider's discovery document and
' creates a verifier, challenge, state and nonce. It then registers the state and verifier with
' the backend, opens the system browser at the authorization URL, and polls the backend by state
' until a final result arrives. The backend must learn the state before the browser opens, or the
' callback cannot be matched.
Imports System.IdentityModel.Tokens.Jwt
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports Newtonsoft.Json
Imports Ralvaria.Utilities.modGeneral

Public Class OAuthProviderClient

    Protected ReadOnly _backendUrl As String

    'used for discovery
    Protected ReadOnly _discoveryURL As String
    Protected ReadOnly _clientId As String
    Protected ReadOnly _scope As String

    Private _codeVerifier As String
    ''' <summary>
    ''' Filled on the first LoginAsync and reused by later calls on the same instance, so discovery
    ''' is fetched once per instance.
    ''' </summary>
    Private _oidcConfig As OpenIdConnectConfiguration

    Public Sub New(discoveryUrl As String, clientId As String, sServer As String, iPort As Integer, Optional scope As String = "openid profile email")
        _discoveryURL = discoveryUrl
        _clientId = clientId
        _backendUrl = BuildBackendURL(sServer, iPort)
        _scope = scope
    End Sub

    Private Function BuildBackendURL(sServer As String, iPort As Integer)
        Return "https://" & sServer & ":" & iPort & "/auth"
    End Function

    Protected Overridable Function BuildAuthorizationUrl(codeChallenge As String, state As String, nonce As String) As String
        ' Falls back to the discovery URL plus "/authorize" when no configuration is loaded or it
        ' carries no authorization endpoint.
        Dim authEndpoint As String = If(_oidcConfig?.AuthorizationEndpoint, _discoveryURL.TrimEnd("/"c) & "/authorize")
        ' Must match the redirect_uri sent to the backend in InitiateBackendSessionAsync, because
        ' the provider redirects to the backend, not to this process.
        Dim redirectUri As String = _backendUrl & "/callback"

        'build OAuth parameters
        Dim parameters As New Dictionary(Of String, String) From {
            {"client_id", _clientId},
            {"redirect_uri", redirectUri},
            {"response_type", "code"},
            {"scope", _scope},
            {"state", state},
            {"nonce", nonce},
            {"code_challenge", codeChallenge},
            {"code_challenge_method", "S256"}
        }

        ' Each key and value is URL-encoded separately, so the spaces in scope and any reserved
        ' characters survive in the query string.
        Dim paramString As String = String.Join("&", parameters.Select(Function(kvp) $"{Web.HttpUtility.UrlEncode(kvp.Key)}={Web.HttpUtility.UrlEncode(kvp.Value)}"))
        Return $"{authEndpoint}?{paramString}"
    End Function

    Private Function LaunchBrowser(url As String) As Process
        ' With UseShellExecute the URL is handed to the shell, which opens it in the user's
        ' default browser.
        Return Process.Start(New ProcessStartInfo() With {
            .FileName = url,
            .UseShellExecute = True
        })
    End Function

    Private Function GenerateCodeVerifier() As String
        ' 32 random bytes base64url-encode to 43 characters (44 with one '=' pad, which is
        ' trimmed), inside the 43 to 128 character range PKCE allows for a verifier.
        Dim bytes(31) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return Base64UrlEncode(bytes)
    End Function

    Private Function GenerateCodeChallenge(codeVerifier As String) As String
        Using sha256 As SHA256 = SHA256.Create()
            ' SHA-256 of the verifier's UTF-8 bytes, base64url-encoded, is the S256 challenge
            ' named in code_challenge_method; the 32-byte hash also yields 43 characters.
            Dim challengeBytes As Byte() = sha256.ComputeHash(Encoding.UTF8.GetBytes(codeVerifier))
            Return Base64UrlEncode(challengeBytes)
        End Using
    End Function

    Private Function GenerateRandomString(length As Integer) As String
        ' length counts random bytes, not output characters; the calls here pass 32, giving
        ' 43-character strings.
        Dim bytes(length - 1) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return Base64UrlEncode(bytes)
    End Function

    Private Function Base64UrlEncode(data As Byte()) As String
        ' Swaps '+' and '/' for '-' and '_' and drops '=' padding, giving a URL-safe value.
        Return Convert.ToBase64String(data).Replace("+"c, "-"c).Replace("/"c, "_"c).TrimEnd("="c)
    End Function

    Public Async Function LoginAsync(providerId As Integer, Optional cancellationToken As CancellationToken = Nothing) As Task(Of LoginResult)
        Dim loginResult As New LoginResult()

        Try
            'step 1: fetch OIDC configuration from IDP
            If _oidcConfig Is Nothing Then
                _oidcConfig = Await cAuthHelpers.FetchOidcDiscoveryAsync(_discoveryURL)
            End If

            'step 2: generate PKCE parameters
            _codeVerifier = GenerateCodeVerifier()
            Dim codeChallenge As String = GenerateCodeChallenge(_codeVerifier)
            Dim state As String = GenerateRandomString(32)
            Dim nonce As String = GenerateRandomString(32)

            ' Registers state and verifier before the browser opens so the backend can match the
            ' callback carrying this state; a failure returns before any browser is launched.
            loginResult = Await InitiateBackendSessionAsync(state, providerId, _codeVerifier, cancellationToken)

            If Not loginResult.Success Then
                Return loginResult
            End If

            'step 4: build auth url with the backend callback redirect
            Dim authUrl As String = BuildAuthorizationUrl(codeChallenge, state, nonce)

            'step 5: launch browser to authorization endpoint
            LaunchBrowser(authUrl)

            'step 6: poll backend for authentication completion
            '          (The backend receives the code at its callback,
            '           exchanges it for tokens, and stores the result.)
            loginResult = Await PollBackendForResultAsync(state, cancellationToken)
        Catch ex As OperationCanceledException
            ' Cancellation is rethrown so the caller sees it instead of a failed result; any other
            ' exception becomes a failure result with the exception text.
            Throw ex
        Catch ex As Exception
            loginResult.Success = False
            loginResult.ErrorMessage = "Error during OAuth flow: " & GetExceptionText(ex, 25)
        End Try

        Return loginResult
    End Function

    Private Async Function InitiateBackendSessionAsync(state As String, providerId As Integer, codeVerifier As String, cancellationToken As CancellationToken) As Task(Of LoginResult)
        Dim loginResult As New LoginResult()
        Try

            Using apiClient = New HttpClient
                Dim input As String = JsonConvert.SerializeObject(New With {.state = state, .provider_id = providerId, .code_verifier = codeVerifier, .redirect_uri = _backendUrl & "/callback"})
                Dim content = New StringContent(input, Encoding.UTF8, "application/json")
                Dim msg = Await apiClient.PostAsync(_backendUrl & "/initiate", content, cancellationToken)
                loginResult.Success = msg.IsSuccessStatusCode
                If loginResult.Success Then
                    Dim jsonString As String = Await msg.Content.ReadAsStringAsync()
                    loginResult = JsonConvert.DeserializeObject(Of LoginResult)(jsonString)
                    ' The deserialized backend body replaces the whole object, so Success is set
                    ' again after it.
                    loginResult.Success = True
                Else
                    Dim errorString As String = Await msg.Content.ReadAsStringAsync()
                    loginResult.ErrorMessage = errorString
                End If
            End Using
        Catch ex As OperationCanceledException When cancellationToken.IsCancellationRequested
            Throw
        Catch ex As Exception
            loginResult.Success = False
            loginResult.ErrorMessage = GetExceptionText(ex, 25)
        End Try

        Return loginResult
    End Function

    Private Async Function PollBackendForResultAsync(state As String, cancellationToken As CancellationToken) As Task(Of LoginResult)
        Dim loginResult As New LoginResult()
        Try

            Dim iAttempts As Integer = 0
            ' Up to 120 attempts about a second apart, after a 300 ms start, so polling gives up
            ' after roughly two minutes plus request time.
            Dim iMaxAttempts As Integer = 120
            Using apiClient = New HttpClient
                Await Task.Delay(300, cancellationToken)

                Do While iAttempts < iMaxAttempts
                    Dim msg = Await apiClient.PostAsync(_backendUrl & "/poll?state=" & state, Nothing, cancellationToken)

                    If msg.IsSuccessStatusCode Then
                        Dim jsonString As String = Await msg.Content.ReadAsStringAsync()
                        loginResult = JsonConvert.DeserializeObject(Of LoginResult)(jsonString)
                        ' A Status below 2 keeps polling; any value of 2 or more ends the loop and
                        ' is returned unchanged.
                        If loginResult.Status < 2 Then
                            Await Task.Delay(1000)
                            iAttempts += 1
                        Else
                            Return loginResult
                        End If
                    Else
                        ' A non-success reply counts as one attempt and is retried rather than
                        ' ending the login.
                        Await Task.Delay(1000, cancellationToken)
                        iAttempts += 1
                        Continue Do
                    End If
                Loop
            End Using

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            Return New LoginResult() With {.Success = False, .ErrorMessage = "Error polling for authentication result: " & GetExceptionText(ex, 25)}
        End Try

        ' Reached once attempts run out; returns the last deserialized result, or an empty
        ' LoginResult if no reply succeeded.
        Return loginResult
    End Function
End Class
