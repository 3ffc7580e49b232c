Imports System.Collections.Concurrent
Imports System.IdentityModel.Tokens
Imports System.IdentityModel.Tokens.Jwt
Imports System.Threading.Tasks
Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

''' <summary>
''' Manages JWT token validation against multiple external OAuth providers
''' </summary>
Public Class JwtTokenService
    Private ReadOnly _providers As New ConcurrentDictionary(Of Integer, IOAuthProvider)
    Private m_writeLogDelegate As WriteLogDelegate
    Private Const INTERNAL_ISSUER As String = "XPressEntryInternal"

    Sub New(Optional writeLog As WriteLogDelegate = Nothing)
        m_writeLogDelegate = writeLog
    End Sub

    ''' <summary>
    ''' Register an external OAuth provider
    ''' </summary>
    Public Sub RegisterProvider(provider As IOAuthProvider)
        If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))

        ' A second registration with the same Id replaces the stored provider, so the latest
        ' object wins.
        _providers.AddOrUpdate(provider.Id, provider, Function(key, existingProvider) provider)

        m_writeLogDelegate?.Invoke($"Registered OAuth provider: {provider.ProviderName} (ID: {provider.Id}, URL: {provider.DiscoveryURL})", LOG_TYPE.INFORMATION_LOG, LOG_SOURCE.MAIN)
    End Sub

    ''' <summary>
    ''' Remove a provider by its local ID
    ''' </summary>
    Public Sub UnregisterProvider(id As Integer)
        Dim provider As IOAuthProvider = Nothing
        ' An unknown id is ignored and nothing is logged.
        If _providers.TryRemove(id, provider) Then
            m_writeLogDelegate?.Invoke($"Unregistered OAuth provider: {provider.ProviderName} (ID: {id})", LOG_TYPE.INFORMATION_LOG, LOG_SOURCE.MAIN)
        End If
    End Sub

    ''' <summary>
    ''' Determine the type of a JWT token without fully validating it
    ''' </summary>
    Public Function DetermineTokenType(ByVal jwtToken As String) As AuthTokenType
        ' Every failure, including unreadable, null or empty input, ends as Unknown, so
        ' callers never see an exception from this method.
        Try
            Dim handler As New JwtSecurityTokenHandler()

            ' Check if we can read the token at all
            If Not handler.CanReadToken(jwtToken) Then
                Return AuthTokenType.Unknown
            End If

            ' Read issuer claim
            Dim jwt = handler.ReadJwtToken(jwtToken)
            Dim issuer As String = jwt.Issuer

            ' A token without an issuer cannot be routed to any checker, so it is rejected as
            ' Unknown.
            If String.IsNullOrWhiteSpace(issuer) Then
                m_writeLogDelegate?.Invoke("Token has no issuer claim", LOG_TYPE.ERROR_LOG, LOG_SOURCE.MAIN)
                Return AuthTokenType.Unknown
            End If

            ' Check for internal issuer
            If issuer = INTERNAL_ISSUER Then
                Return AuthTokenType.Internal
            End If

            ' Check for known external provider patterns
            If issuer.Contains("okta.com") Then
                Return AuthTokenType.Okta
            End If

            If issuer.Contains("microsoft.com") OrElse
                issuer.Contains("windows.net") OrElse
                issuer.Contains("microsoftonline.com") Then
                Return AuthTokenType.EntraID
            End If

            ' Default to external for unknown issuers
            Return AuthTokenType.External

        Catch ex As Exception
            m_writeLogDelegate?.Invoke($"Error determining token type: {GetExceptionText(ex, 25)}", LOG_TYPE.ERROR_LOG, LOG_SOURCE.MAIN)
            Return AuthTokenType.Unknown
        End Try
    End Function

    ''' <summary>
    ''' Get a provider by matching the issuer claim to a provider's OIDC discovery endpoint
    ''' </summary>
    Public Function GetProviderByIssuer(issuerUrl As String) As IOAuthProvider
        ' This uses only config that is already loaded. Providers whose OIDCConfig is Nothing
        ' never match here, while GetProviderByIssuerAsync would load it first.
        Return _providers.Values.FirstOrDefault(Function(p) p.OIDCConfig?.Issuer = issuerUrl)
    End Function

    ''' <summary>
    ''' Get a provider by its local ID
    ''' </summary>
    Public Function GetProviderById(id As Integer) As IOAuthProvider
        Dim provider As IOAuthProvider = Nothing
        _providers.TryGetValue(id, provider)
        Return provider
    End Function

    ''' <summary>
    ''' Enumerate all registered providers
    ''' </summary>
    Public Function GetAllProviders() As IEnumerable(Of IOAuthProvider)
        ' Values is a snapshot, so providers added or removed later do not show up in it.
        Return _providers.Values
    End Function

    ''' <summary>
    ''' Register a provider and optionally validate its OIDC configuration
    ''' </summary>
    Public Async Function RegisterProviderAsync(provider As IOAuthProvider) As Task
        If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))

        ' Optionally pre-fetch OIDC config to validate the provider is accessible
        Try
            ' A failed fetch only logs a warning and the provider is still registered.
            ' GetProviderByIssuerAsync asks for the config again on each lookup.
            Await provider.GetOIDCConfigAsync()
        Catch ex As Exception
            m_writeLogDelegate?.Invoke($"Warning: Failed to pre-fetch OIDC config for provider {provider.ProviderName}: {GetExceptionText(ex, 25)}", LOG_TYPE.WARNING_LOG, LOG_SOURCE.MAIN)
        End Try

        ' Unlike RegisterProvider, TryAdd keeps an already registered provider with this Id
        ' and does not store the new one.
        _providers.TryAdd(provider.Id, provider)
        m_writeLogDelegate?.Invoke($"Registered OAuth provider: {provider.ProviderName} (ID: {provider.Id}, URL: {provider.DiscoveryURL})", LOG_TYPE.INFORMATION_LOG, LOG_SOURCE.MAIN)
    End Function

    ''' <summary>
    ''' Validates a token against all registered providers
    ''' </summary>
    Public Async Function ValidateTokenAsync(jwtToken As String) As Task(Of TokenValidationResult)
        Try
            ' First, determine token type without validation
            Dim tokenType As AuthTokenType = DetermineTokenType(jwtToken)

            ' If we can't even determine the type, reject immediately
            If tokenType = AuthTokenType.Unknown Then
                Return New TokenValidationResult With {
                    .IsValid = False,
                    .ErrorMessage = "Unknown token issuer or invalid token format"
                }
            End If

            ' Handle internal tokens
            If tokenType = AuthTokenType.Internal Then
                m_writeLogDelegate?.Invoke("Validating internal JWT token", LOG_TYPE.DEBUG_LOG, LOG_SOURCE.MAIN)
                Return Await ValidateInternalTokenAsync(jwtToken)
            End If

            ' Handle external tokens
            Dim jwt = New JwtSecurityTokenHandler().ReadJwtToken(jwtToken)
            Dim issuer As String = jwt.Issuer

            ' Find the provider for this issuer
            Dim provider = Await GetProviderByIssuerAsync(issuer)

            If provider IsNot Nothing Then
                m_writeLogDelegate?.Invoke($"Validating token with provider: {provider.ProviderName}", LOG_TYPE.DEBUG_LOG, LOG_SOURCE.MAIN)
                Return Await provider.ValidateTokenAsync(jwtToken)
            End If

            ' No provider found for this issuer
            m_writeLogDelegate?.Invoke($"No provider registered for issuer: {issuer}", LOG_TYPE.ERROR_LOG, LOG_SOURCE.MAIN)
            Return New TokenValidationResult With {
            .IsValid = False,
            .ErrorMessage = $"No provider registered for issuer: {issuer}"
        }

        Catch ex As Exception
            ' Every exception becomes an invalid result, so callers only need to check
            ' IsValid.
            m_writeLogDelegate?.Invoke($"Token validation error: {GetExceptionText(ex, 25)}", LOG_TYPE.ERROR_LOG, LOG_SOURCE.MAIN)
            Return New TokenValidationResult With {
            .IsValid = False,
            .ErrorMessage = "Token validation error: " & GetExceptionText(ex, 25)
        }
        End Try
    End Function

    ''' <summary>
    ''' Validate an internal JWT token
    ''' </summary>
    Private Async Function ValidateInternalTokenAsync(jwtToken As String) As Task(Of TokenValidationResult)
        ' The internal check is synchronous, so it runs on the thread pool to avoid blocking
        ' the caller.
        Return Await Task.Run(Function() InternalJwtTokenService.ValidateToken(jwtToken))
    End Function

    ''' <summary>
    ''' Try to match a token against all providers by checking OIDC issuer metadata
    ''' </summary>
    Public Async Function GetProviderByIssuerAsync(issuerUrl As String) As Task(Of IOAuthProvider)
        ' Check if any provider's OIDC config matches
        For Each provider In _providers.Values
            Try
                ' Ensure OIDC config is loaded
                Dim config = Await provider.GetOIDCConfigAsync()

                ' A provider whose config fails to load or comes back Nothing is skipped
                ' rather than ending the search.
                If config IsNot Nothing AndAlso config.Issuer = issuerUrl Then
                    Return provider
                End If
            Catch ex As Exception
                ' Skip this provider if we can't load its config
                m_writeLogDelegate?.Invoke($"Error checking issuer for provider {provider.ProviderName}: {GetExceptionText(ex, 25)}", LOG_TYPE.WARNING_LOG, LOG_SOURCE.MAIN)
            End Try
        Next

        Return Nothing
    End Function
End Class
