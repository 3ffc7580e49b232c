' Two shared async methods send JSON to the same HTTPS /auth/initiate endpoint and turn the reply
' into a LoginResult: one uses a password grant and one uses a refresh_token grant. Each call
' builds its own HttpClient with a 30-second timeout and disposes it afterwards, so no client or
' state is shared between calls. Network errors, timeouts and any other exceptions are caught and
' reported through ErrorMessage with Success set to False, so callers get a result object rather
' than an exception.
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Ralvaria.Utilities

Public Class cInternalJWTAuth

    ''' <summary>
    ''' Authenticate a user with the internal JWT authentication server
    ''' </summary>
    ''' <param name="serverHost">Host of the authentication server</param>
    ''' <param name="username">The username to authenticate</param>
    ''' <param name="password">The password</param>
    ''' <param name="iPort">port of the auth server (default 30001)</param>
    ''' <returns>LoginResult with access and refresh tokens</returns>
    Public Shared Async Function LoginStandardAsync(serverHost As String, username As String, password As String, Optional iPort As Integer = 30001) As Task(Of LoginResult)
        Dim sURI As String
        Dim LR As New LoginResult
        Dim Response As HttpResponseMessage

        Try
            sURI = $"https://{serverHost}:{iPort}/auth/initiate"

            'build request
            Dim sTYPE = "password"

            ' The Windows identity is used only when both values are null or empty: its account
            ' name becomes the username and its SID string becomes the password. If only one of
            ' them is empty, both are sent as given.
            If String.IsNullOrEmpty(username) AndAlso String.IsNullOrEmpty(password) Then
                'for the DemoServer test; otherwise use the lookup method
                Dim WI = System.Security.Principal.WindowsIdentity.GetCurrent()
                username = WI.Name
                password = WI.User.Value
            End If

            Dim PostData = JsonConvert.SerializeObject(New With {.grant_type = sTYPE, .username = username, .password = password})
            Dim Content As New StringContent(PostData, Encoding.UTF8, "application/json")

            Dim Handler As New HttpClientHandler()

            ' The Using block disposes the client after a single request; the timeout set here is
            ' what produces the TaskCanceledException handled below.
            Using HttpClient As New HttpClient(Handler) With {.Timeout = TimeSpan.FromSeconds(30)}
                Response = Await HttpClient.PostAsync(sURI, Content)

                Dim responseText = Await Response.Content.ReadAsStringAsync()

                If Response.IsSuccessStatusCode Then
                    'SUCCESS: deserialize the token set
                    LR = JsonConvert.DeserializeObject(Of LoginResult)(responseText)
                Else
                    ' The error body is first read as a LoginResult so that any error fields from
                    ' the server are kept. If it deserializes to Nothing, for example from an
                    ' empty body, a new result is made holding only the status, such as "HTTP
                    ' NotFound: Not Found".
                    Try
                        'ERROR: deserialize error info from response
                        LR = JsonConvert.DeserializeObject(Of LoginResult)(responseText)
                        If LR Is Nothing Then LR = New LoginResult With {.ErrorMessage = $"HTTP {Response.StatusCode}: {Response.ReasonPhrase}"}
                    Catch ex As Exception
                        ' LR is still the object created at the start here, because the failed
                        ' deserialize never assigned to it.
                        LR.ErrorMessage = $"HTTP {Response.StatusCode}: {Response.ReasonPhrase}"
                    End Try
                End If

            End Using

        Catch ex As HttpRequestException
            ' The specific handlers come before the general Exception handler, so network and
            ' timeout failures each get their own message.
            LR.ErrorMessage = $"Network error: {GetExceptionText(ex, 25)}"
            LR.Success = False

        Catch ex As TaskCanceledException
            LR.ErrorMessage = "Request timed out. Please check if the service is running."
            LR.Success = False

        Catch ex As Exception
            LR.ErrorMessage = $"Unexpected error: {GetExceptionText(ex, 25)}"
            LR.Success = False

        End Try

        ' Every exception is caught above, so this return is reached on every path.
        Return LR

    End Function

    ''' <summary>
    ''' Refresh an access token using a refresh token
    ''' Note: This method does NOT cache the token
    ''' </summary>
    Public Shared Async Function RefreshTokenAsync(serverHost As String, refreshToken As String, Optional iPort As Integer = 30001) As Task(Of LoginResult)
        ' The result is created before the Try so that every catch branch has an object to write
        ' its error into.
        Dim LR As New LoginResult

        Try
            ' This uses the same endpoint as the login request; only the grant_type and the
            ' refresh_token field differ from the login body.
            Dim sURI = $"https://{serverHost}:{iPort}/auth/initiate"

            Dim PostData = JsonConvert.SerializeObject(New With {
                .grant_type = "refresh_token",
                .refresh_token = refreshToken
                })

            Dim Content As New StringContent(PostData, Encoding.UTF8, "application/json")

            Dim Handler As New HttpClientHandler()

            Using HttpClient As New HttpClient(Handler) With {.Timeout = TimeSpan.FromSeconds(30)}

                Dim Response = Await HttpClient.PostAsync(sURI, Content)
                Dim ResponseText = Await Response.Content.ReadAsStringAsync()

                If Response.IsSuccessStatusCode Then
                    LR = JsonConvert.DeserializeObject(Of LoginResult)(ResponseText)
                Else
                    Try
                        LR = JsonConvert.DeserializeObject(Of LoginResult)(ResponseText)
                        If LR Is Nothing Then LR = New LoginResult With {.ErrorMessage = $"HTTP {Response.StatusCode}: {Response.ReasonPhrase}"}
                    Catch ex As Exception
                        LR.ErrorMessage = $"HTTP {Response.StatusCode}: {Response.ReasonPhrase}"
                    End Try
                End If
            End Using

        Catch ex As HttpRequestException
            LR.ErrorMessage = $"Network error: {GetExceptionText(ex, 25)}"
            LR.Success = False

        Catch ex As TaskCanceledException
            ' This covers the 30-second client timeout, which HttpClient reports as a cancelled
            ' task.
            LR.ErrorMessage = "Token refresh timed out."
            LR.Success = False

        Catch ex As Exception
            LR.ErrorMessage = $"Unexpected error: {GetExceptionText(ex, 25)}"
            LR.Success = False

        End Try

        Return LR

    End Function

End Class

''' <summary>
''' This is a separate result shape that neither method above produces; LoginId starts at -1 until
''' it is assigned.
''' </summary>
Public Class OAuthLoginResult
    Public Property Success As Boolean
    Public Property IsCancelled As Boolean
    Public Property ErrorMessage As String
    Public Property AccessToken As String

    ''' <summary>
    ''' Database login ID of the new session (-1 if none).
    ''' </summary>
    Public Property LoginId As Integer = -1
End Class
