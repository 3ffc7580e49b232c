Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports System.IdentityModel.Tokens.Jwt
Imports Ralvaria.Models.Entities.Models
Imports System.Threading.Tasks

''' <summary>
''' Generic OAuth provider interface for external authentication and authorization
''' Supports OAuth 2.0 / OpenID Connect providers like Okta, Auth0, Azure AD, etc.
''' </summary>
Public Interface IOAuthProvider
    ''' <summary>
    ''' Gets the unique identifier for this OAuth provider instance
    ''' </summary>
    ReadOnly Property Id As Integer

    ''' <summary>
    ''' Gets the unique identifier for this OAuth provider type (e.g., "okta", "auth0", "azuread")
    ''' </summary>
    ReadOnly Property ProviderName As String

    ''' <summary>
    ''' Address of the provider's OpenID Connect discovery document.
    ''' </summary>
    ReadOnly Property DiscoveryURL As String

    ''' <summary>
    ''' The only writable member, so callers can store a configuration obtained from
    ''' GetOIDCConfigAsync.
    ''' </summary>
    Property OIDCConfig As OpenIdConnectConfiguration


    Function GetOIDCConfigAsync() As Task(Of OpenIdConnectConfiguration)

    ''' <summary>
    ''' Validates an OAuth access token and extracts claims
    ''' </summary>
    ''' <param name="accessToken">The OAuth access token to validate</param>
    ''' <returns>Token validation result with user claims</returns>
    Function ValidateTokenAsync(accessToken As String) As Task(Of TokenValidationResult)

    ''' <summary>
    ''' Exchanges authorization code for tokens (access, ID, refresh)
    ''' </summary>
    ''' <param name="authCode">Authorization code from OAuth callback</param>
    ''' <param name="codeVerifier">PKCE code verifier (for validation)</param>
    ''' <param name="redirectUri">Optional redirect URI override (uses configured default if not provided)</param>
    ''' <returns>LoginResult with tokens or error message</returns>
    Function ExchangeCodeForTokensAsync(authCode As String, codeVerifier As String, redirectUri As String) As Task(Of LoginResult)

    ''' <summary>
    ''' Refreshes an access token using a refresh token
    ''' Automatically extends access duration without requiring user re-login
    ''' </summary>
    ''' <param name="refreshToken">The refresh token issued during login</param>
    ''' <returns>TokenExchangeResult with new access token or error message</returns>
    Function RefreshTokenAsync(refreshToken As String) As Task(Of TokenExchangeResult)

    ''' <summary>
    ''' Gets groups that a user belongs to
    ''' </summary>
    ''' <param name="userId">User identifier (sub, external ID, or claim value)</param>
    ''' <param name="accessToken">Optional access token for API authentication</param>
    ''' <returns>User group membership data</returns>
    Function GetUserGroupsAsync(userId As String, Optional accessToken As String = Nothing) As Task(Of UserGroupsResult)

    ''' <summary>
    ''' Gets all available groups from the OAuth provider
    ''' </summary>
    ''' <param name="groupIds">List of external group IDs (null or empty for all groups)</param>
    ''' <param name="searchFilter">Optional search filter for group names or IDs</param>
    ''' <param name="accessToken">Optional access token for API authentication</param>
    ''' <returns>All available external groups</returns>
    Function GetAllGroupsAsync(Optional groupIds As List(Of String) = Nothing, Optional searchFilter As String = Nothing, Optional accessToken As String = Nothing) As Task(Of AllGroupsResult)

    Function GetConfigData() As OAuthConfigData

End Interface
