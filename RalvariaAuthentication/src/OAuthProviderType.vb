''' <summary>
''' The provider_type values of oauth_providers: AzureAD is the provider OAuthConfigData calls Entra.
''' </summary>
Public Enum OAuthProviderType
    Okta = 1
    AzureAD = 2
End Enum
