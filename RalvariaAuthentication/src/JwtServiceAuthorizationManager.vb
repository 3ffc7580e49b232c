Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Threading
Imports Ralvaria.Models
Imports System.Security.Claims
Imports System.Security.Principal
Imports Ralvaria.Utilities.Logging
Imports System.Web
Imports System.Threading.Tasks
Imports Ralvaria.Utilities


''' <summary>
''' WCF ServiceAuthorizationManager that validates JWT Bearer tokens from the Authorization header.
''' Extracts and validates tokens directly from message headers using JwtTokenService.
''' </summary>
Public Class JwtServiceAuthorizationManager
    Inherits ServiceAuthorizationManager

    ''' <summary>
    ''' Shared by every instance, so each constructor call replaces the service that all
    ''' instances use.
    ''' </summary>
    Private Shared _jwtService As JwtTokenService
    Private m_writeLogDelegate As WriteLogDelegate

    ''' <summary>
    ''' Constructor that accepts JwtTokenService and optional logging delegate.
    ''' </summary>
    ''' <param name="jwtService">JwtTokenService instance for token validation</param>
    ''' <param name="writeLog">Optional logging delegate</param>
    Public Sub New(jwtService As JwtTokenService, Optional writeLog As WriteLogDelegate = Nothing)
        _jwtService = jwtService
        m_writeLogDelegate = writeLog
    End Sub

    ''' <summary>
    ''' Main authorization check. Validates JWT Bearer token from Authorization header.
    ''' </summary>
    Protected Overrides Function CheckAccessCore(operationContext As OperationContext) As Boolean
        Try
            ' Skip authorization for SilentPing
            Dim operationName As String = GetOperationName(operationContext)
            ' Case-insensitive match on the last action segment, checked before any header is
            ' read, so SilentPing needs no token. When no name can be read, the call falls
            ' through to the token check.
            If Not String.IsNullOrEmpty(operationName) AndAlso operationName.ToUpper() = "SILENTPING" Then
                Return True
            End If

            ' Extract JWT token from Authorization header
            Dim token As String = ExtractBearerToken(operationContext)

            ' A missing or blank token denies the call and never continues anonymously.
            If String.IsNullOrWhiteSpace(token) Then
                If m_writeLogDelegate IsNot Nothing Then
                    m_writeLogDelegate($"No JWT token in Authorization header for operation '{operationName}', access denied - JWT required", LOG_TYPE.Critical, LOG_SOURCE.Server)
                End If
                Return False
            End If

            ' Validate JWT token
            Dim validationResult As TokenValidationResult = ValidateTokenSync(token)

            ' Any validation failure, including exceptions turned into results by
            ' ValidateTokenSync, ends here with access denied.
            If Not validationResult.IsValid Then
                If m_writeLogDelegate IsNot Nothing Then
                    m_writeLogDelegate($"JWT token validation failed for operation '{operationName}': {validationResult.ErrorMessage}", LOG_TYPE.Critical, LOG_SOURCE.Server)
                End If
                Return False
            End If

            ' Token is valid - populate Thread.CurrentPrincipal
            SetAuthenticationContext(operationContext, validationResult)

            ' SetAuthenticationContext logs its own errors instead of throwing, so access is
            ' granted even if the principal could not be set.
            Return True

        Catch ex As Exception
            ' Any unexpected error denies access rather than letting the call through.
            If m_writeLogDelegate IsNot Nothing Then
                m_writeLogDelegate($"Error in JWT authorization: {modGeneral.GetExceptionText(ex, 25)}", LOG_TYPE.Critical, LOG_SOURCE.Server)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Extracts the operation name from the WCF operation context.
    ''' </summary>
    Private Function GetOperationName(context As OperationContext) As String
        Try
            ' Get operation name from the action
            If context.IncomingMessageHeaders IsNot Nothing AndAlso
               Not String.IsNullOrEmpty(context.IncomingMessageHeaders.Action) Then

                ' Action is usually in format "http://ralvaria.com/SilentPing"
                Dim action As String = context.IncomingMessageHeaders.Action

                ' Extract just the operation name (last part after /)
                Dim lastSlash As Integer = action.LastIndexOf("/"c)
                ' An action with a trailing slash, such as "a/b/", or with no slash at all is
                ' returned whole and will not match SilentPing.
                If lastSlash >= 0 AndAlso lastSlash < action.Length - 1 Then
                    Return action.Substring(lastSlash + 1)
                End If

                Return action
            End If
        Catch ex As Exception
            If m_writeLogDelegate IsNot Nothing Then
                m_writeLogDelegate($"Error getting operation name: {modGeneral.GetExceptionText(ex, 25)}", LOG_TYPE.Warning, LOG_SOURCE.Server)
            End If
        End Try
        ' Nothing when there is no action header or reading it failed. The caller then
        ' requires a token.
        Return Nothing
    End Function

    ''' <summary>
    ''' Extracts Bearer token from the custom "Authorization" message header,
    ''' falling back to the HTTP "Authorization" request header.
    ''' </summary>
    Private Function ExtractBearerToken(context As OperationContext) As String
        Try
            ' Try custom Authorization message header first (preferred method)
            Try
                Dim headerIndex As Integer = context.IncomingMessageHeaders.FindHeader("Authorization", "http://ralvaria.com/jwt")
                If headerIndex >= 0 Then
                    Dim headerValue As String = context.IncomingMessageHeaders.GetHeader(Of String)(headerIndex)

                    If Not String.IsNullOrWhiteSpace(headerValue) AndAlso
                       headerValue.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then
                        ' 7 is the length of "Bearer " including the space. For example,
                        ' "Bearer abc " gives "abc".
                        Return headerValue.Substring(7).Trim()
                    End If
                End If
            Catch ex As Exception
                ' Logged only as a warning so that the HTTP header fallback still runs.
                If m_writeLogDelegate IsNot Nothing Then
                    m_writeLogDelegate($"Error checking custom message header: {modGeneral.GetExceptionText(ex, 25)}", LOG_TYPE.Warning, LOG_SOURCE.Server)
                End If
            End Try

            ' Fallback: Check HttpRequestMessageProperty (works when not using Transport binding)
            Try
                ' The property is present only for HTTP-based transports. Otherwise this step
                ' finds nothing.
                If context.IncomingMessageProperties.ContainsKey(HttpRequestMessageProperty.Name) Then
                    Dim httpRequest As HttpRequestMessageProperty = CType(context.IncomingMessageProperties(HttpRequestMessageProperty.Name), HttpRequestMessageProperty)
                    If httpRequest IsNot Nothing AndAlso httpRequest.Headers IsNot Nothing Then
                        Dim authHeader As String = httpRequest.Headers("Authorization")
                        If Not String.IsNullOrWhiteSpace(authHeader) AndAlso authHeader.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then
                            If m_writeLogDelegate IsNot Nothing Then
                                m_writeLogDelegate("JWT token found in HttpRequestMessageProperty", LOG_TYPE.Debug, LOG_SOURCE.Server)
                            End If
                            Return authHeader.Substring(7).Trim()
                        End If
                    End If
                End If
            Catch ex As Exception
                If m_writeLogDelegate IsNot Nothing Then
                    m_writeLogDelegate($"Error checking HttpRequestMessageProperty: {modGeneral.GetExceptionText(ex, 25)}", LOG_TYPE.Warning, LOG_SOURCE.Server)
                End If
            End Try

        Catch ex As Exception
            If m_writeLogDelegate IsNot Nothing Then
                m_writeLogDelegate($"Error extracting Bearer token: {modGeneral.GetExceptionText(ex, 25)}", LOG_TYPE.Critical, LOG_SOURCE.Server)
            End If
        End Try

        ' Nothing means no usable token in either place, and the caller denies the call.
        Return Nothing
    End Function

    ''' <summary>
    ''' Synchronously validates JWT token.
    ''' </summary>
    Private Function ValidateTokenSync(token As String) As TokenValidationResult
        Try
            ' Call async validation and wait
            Dim validationTask As Task(Of TokenValidationResult) = _jwtService.ValidateTokenAsync(token)
            ' Blocks the WCF thread until validation finishes, because CheckAccessCore must
            ' return a Boolean synchronously.
            validationTask.Wait()
            Return validationTask.Result
        Catch ex As AggregateException
            Dim innerException = ex.InnerException
            ' Wait wraps failures in AggregateException. The whole exception text, not only
            ' the inner one, goes into ErrorMessage.
            Return New TokenValidationResult With {
            .IsValid = False,
            .ErrorMessage = modGeneral.GetExceptionText(ex, 25)
        }
        Catch ex As Exception
            ' Every failure becomes an invalid result, so the caller denies instead of
            ' throwing.
            Return New TokenValidationResult With {
            .IsValid = False,
            .ErrorMessage = modGeneral.GetExceptionText(ex, 25)
        }
        End Try
    End Function

    ''' <summary>
    ''' Sets Thread.CurrentPrincipal and message properties with validated user information.
    ''' </summary>
    Private Sub SetAuthenticationContext(context As OperationContext, result As TokenValidationResult)
        Try
            ' Build list of claims
            Dim claimList As New List(Of Claim)

            ' Standard WS-* claim types, each added only when its value is non-empty.
            If Not String.IsNullOrEmpty(result.Username) Then
                claimList.Add(New Claim("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/name", result.Username))
            End If

            If Not String.IsNullOrEmpty(result.Email) Then
                claimList.Add(New Claim("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/emailaddress", result.Email))
            End If

            If Not String.IsNullOrEmpty(result.User) Then
                claimList.Add(New Claim("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/nameidentifier", result.User))
            End If

            ' Raw claims are appended after the standard ones. A key equal to a standard type
            ' adds a second claim of that type and does not replace the first.
            If result.Claims IsNot Nothing Then
                For Each claimPair As KeyValuePair(Of String, String) In result.Claims
                    claimList.Add(New Claim(claimPair.Key, claimPair.Value))
                Next
            End If

            ' Create ClaimsIdentity with JWT as auth type
            Dim identity As New ClaimsIdentity(claimList, "JWT")

            ' Create ClaimsPrincipal
            Dim principal As New ClaimsPrincipal(identity)

            ' METHOD 1: Set ClaimsPrincipal for current thread (WCF operation is synchronous)
            Thread.CurrentPrincipal = principal

            ' METHOD 2: Set HttpContext.Current.User if available (for REST services)
            Try
                ' HttpContext.Current is Nothing outside ASP.NET-hosted requests. Failures
                ' here are ignored, and the thread principal still stands.
                If HttpContext.Current IsNot Nothing Then
                    HttpContext.Current.User = principal
                End If
            Catch ex As Exception
                ' HttpContext may not be available in all WCF scenarios
            End Try


            ' Populate LoggedInUserRoleData in message properties for WCF services
            If result.LoginInfo IsNot Nothing Then
                ' An existing entry is kept, so the first value wins. Adding an existing key
                ' would throw and end in the catch below.
                If Not context.IncomingMessageProperties.ContainsKey("LoggedInUserRoleData") Then
                    context.IncomingMessageProperties.Add("LoggedInUserRoleData", result.LoginInfo)
                End If
            End If


        Catch ex As Exception
            ' Errors are only logged here, and CheckAccessCore still returns True afterwards.
            If m_writeLogDelegate IsNot Nothing Then
                m_writeLogDelegate($"Error setting authentication context: {modGeneral.GetExceptionText(ex, 25)}", LOG_TYPE.Critical, LOG_SOURCE.Server)
            End If
        End Try
    End Sub

End Class
