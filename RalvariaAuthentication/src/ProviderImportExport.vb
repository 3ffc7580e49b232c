Imports Microsoft.IdentityModel.Protocols.OpenIdConnect
Imports Newtonsoft.Json
Imports System.IO

''' <summary>
''' Helper class for exporting and importing OAuth provider configurations
''' </summary>
Public Class ProviderImportExport

#Region "Export Methods"

    ''' <summary>
    ''' Export a single provider to JSON string
    ''' </summary>
    ''' <param name="config">Provider configuration to export</param>
    ''' <returns>JSON string of provider</returns>
    Public Shared Function ExportProvider(config As OAuthConfigData) As String
        ' Failures are rethrown wrapped with the provider name; the original cause is in
        ' InnerException.
        Try
            Dim exportData = ProviderExportData.FromOAuthConfigData(config)
            Return JsonConvert.SerializeObject(exportData, Formatting.Indented)
        Catch ex As Exception
            Throw New Exception($"Failed to export provider '{config.Name}': {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Export a provider to JSON file
    ''' </summary>
    ''' <param name="config">Provider configuration</param>
    ''' <param name="filePath">File path to save to</param>
    Public Shared Sub ExportProviderToFile(config As OAuthConfigData, filePath As String)
        Try
            Dim json = ExportProvider(config)
            ' Overwrites any existing file without asking.
            System.IO.File.WriteAllText(filePath, json)
        Catch ex As Exception
            ' Errors from ExportProvider arrive already wrapped, so the message carries both
            ' the file path and the provider name.
            Throw New Exception($"Failed to export provider to file '{filePath}': {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Export multiple providers to single JSON with description
    ''' </summary>
    ''' <param name="configs">List of provider configurations</param>
    ''' <param name="description">Optional description for the export pack</param>
    ''' <returns>JSON string of export container</returns>
    Public Shared Function ExportProviders(configs As List(Of OAuthConfigData), Optional description As String = Nothing) As String
        Try
            Dim container As New ProviderExportContainer()
            ' One failing entry aborts the whole export; no partial JSON is returned.
            For Each config In configs
                container.Providers.Add(ProviderExportData.FromOAuthConfigData(config))
            Next
            Return JsonConvert.SerializeObject(container, Formatting.Indented)
        Catch ex As Exception
            Throw New Exception($"Failed to export providers: {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Export multiple providers to JSON file
    ''' </summary>
    ''' <param name="configs">List of provider configurations</param>
    ''' <param name="filePath">File path to save to</param>
    ''' <param name="description">Optional description</param>
    Public Shared Sub ExportProvidersToFile(configs As List(Of OAuthConfigData), filePath As String, Optional description As String = Nothing)
        Try
            Dim json = ExportProviders(configs, description)
            System.IO.File.WriteAllText(filePath, json)
        Catch ex As Exception
            Throw New Exception($"Failed to export providers to file '{filePath}': {ex.Message}", ex)
        End Try
    End Sub

#End Region

#Region "Import Methods"

    ''' <summary>
    ''' Import a single provider from JSON string
    ''' </summary>
    ''' <param name="json">JSON string of provider</param>
    ''' <returns>OAuthConfig object</returns>
    Public Shared Function ImportProvider(json As String) As OAuthConfigData
        Try
            ' A JSON literal null deserializes to Nothing and then fails in ToOAuthConfigData,
            ' surfacing as the wrapped exception below.
            Dim exportData = JsonConvert.DeserializeObject(Of ProviderExportData)(json)
            ' The file carries no id, so a single import always gets id 0.
            Return exportData.ToOAuthConfigData(0)
        Catch ex As Exception
            Throw New Exception($"Failed to import provider from JSON: {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Import a provider from JSON file
    ''' </summary>
    ''' <param name="filePath">File path to read from</param>
    ''' <returns>OAuthConfigData object</returns>
    Public Shared Function ImportProviderFromFile(filePath As String) As OAuthConfigData
        Try
            ' The FileNotFoundException thrown here is caught and wrapped below, so callers
            ' see a plain Exception and must check InnerException for the missing-file case.
            If Not System.IO.File.Exists(filePath) Then
                Throw New FileNotFoundException($"Import file not found: {filePath}")
            End If

            Dim json = System.IO.File.ReadAllText(filePath)
            Return ImportProvider(json)
        Catch ex As Exception
            Throw New Exception($"Failed to import provider from file '{filePath}': {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Import multiple providers from JSON string
    ''' </summary>
    ''' <param name="json">JSON string of export container</param>
    ''' <returns>List of OAuthConfig objects</returns>
    Public Shared Function ImportProviders(json As String) As List(Of OAuthConfigData)
        Try
            ' A JSON object with no providers key keeps the container's empty list and yields
            ' an empty result; the version value is never checked.
            Dim container = JsonConvert.DeserializeObject(Of ProviderExportContainer)(json)
            Dim configs As New List(Of OAuthConfigData)()

            ' Ids are the zero-based positions in the file, not ids from any source
            ' installation; the first provider gets 0, as in single import.
            Dim id As Integer = 0
            For Each exportData In container.Providers
                configs.Add(exportData.ToOAuthConfigData(id))
                id += 1
            Next

            Return configs
        Catch ex As Exception
            Throw New Exception($"Failed to import providers from JSON: {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Import multiple providers from JSON file
    ''' </summary>
    ''' <param name="filePath">File path to read from</param>
    ''' <returns>List of OAuthConfigData objects</returns>
    Public Shared Function ImportProvidersFromFile(filePath As String) As List(Of OAuthConfigData)
        Try
            If Not System.IO.File.Exists(filePath) Then
                Throw New FileNotFoundException($"Import file not found: {filePath}")
            End If

            Dim json = System.IO.File.ReadAllText(filePath)
            Return ImportProviders(json)
        Catch ex As Exception
            Throw New Exception($"Failed to import providers from file '{filePath}': {ex.Message}", ex)
        End Try
    End Function

#End Region

#Region "Validation Methods"

    ''' <summary>
    ''' Validate a provider configuration has all required fields
    ''' </summary>
    ''' <param name="config">Configuration to validate</param>
    ''' <param name="errors">Output list of validation errors</param>
    ''' <returns>True if valid, False otherwise</returns>
    Public Shared Function ValidateProvider(config As OAuthConfigData, ByRef errors As List(Of String)) As Boolean
        ' Any list the caller passed in is replaced, and every check runs so all missing
        ' fields are reported together.
        errors = New List(Of String)()

        If String.IsNullOrWhiteSpace(config.Name) Then
            errors.Add("Provider name is required")
        End If

        ' Only 1 and 2 pass; 0 (ProviderType.None) and the -1 Fill uses for a null column are
        ' rejected.
        If config.provider_type < 1 OrElse config.provider_type > 2 Then
            errors.Add("Provider type must be specified (1=Okta, 2=Entra ID)")
        End If

        If String.IsNullOrWhiteSpace(config.discovery_url) Then
            errors.Add("Discovery URL is required")
        End If

        If String.IsNullOrWhiteSpace(config.client_id) Then
            errors.Add("Client ID is required")
        End If

        ' client_secret is not checked, so a config without one still counts as valid.
        Return errors.Count = 0
    End Function

    ''' <summary>
    ''' Detect whether JSON is a single provider or multiple providers
    ''' </summary>
    ''' <param name="json">JSON string to analyze</param>
    ''' <returns>"single", "batch", "unknown" or "invalid"</returns>
    Public Shared Function DetectExportType(json As String) As String
        Try
            ' Parse accepts only a JSON object; an array, a bare value or malformed text
            ' throws and returns "invalid".
            Dim jObj = Newtonsoft.Json.Linq.JObject.Parse(json)

            ' Key lookup is case-sensitive, hence both spellings. Batch is tested first, so an
            ' object with a providers key counts as batch even if it also has a name.
            If jObj("Providers") IsNot Nothing OrElse jObj("providers") IsNot Nothing Then
                Return "batch"
            ElseIf jObj("ProviderType") IsNot Nothing OrElse jObj("Name") IsNot Nothing OrElse jObj("provider_type") IsNot Nothing OrElse jObj("name") IsNot Nothing Then
                Return "single"
            Else
                Return "unknown"
            End If
        Catch ex As Exception
            Return "invalid"
        End Try
    End Function

#End Region

#Region "Security Methods"

    ''' <summary>
    ''' Export provider with sanitized client secret (for logging/display)
    ''' </summary>
    ''' <param name="config">Provider configuration</param>
    ''' <returns>JSON with redacted client secret</returns>
    Public Shared Function ExportProviderSanitized(config As OAuthConfigData) As String
        Try
            Dim exportData = ProviderExportData.FromOAuthConfigData(config)
            ' The marker replaces the secret even when none was set. This output is not for
            ' reimport: ImportProvider would store "[REDACTED]" as the secret.
            exportData.ClientSecret = "[REDACTED]"
            Return JsonConvert.SerializeObject(exportData, Formatting.Indented)
        Catch ex As Exception
            Throw New Exception($"Failed to export sanitized provider '{config.Name}': {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Export multiple providers without client secrets
    ''' </summary>
    ''' <param name="configs">List of provider configurations</param>
    ''' <param name="description">Optional description</param>
    ''' <returns>JSON without secrets</returns>
    Public Shared Function ExportProvidersSanitized(configs As List(Of OAuthConfigData), Optional description As String = Nothing) As String
        Try
            Dim container As New ProviderExportContainer()
            For Each config In configs
                Dim exportData = ProviderExportData.FromOAuthConfigData(config)
                ' Same marker for every entry, so this JSON must not be imported back either.
                exportData.ClientSecret = "[REDACTED]"
                container.Providers.Add(exportData)
            Next
            Return JsonConvert.SerializeObject(container, Formatting.Indented)
        Catch ex As Exception
            Throw New Exception($"Failed to export sanitized providers: {ex.Message}", ex)
        End Try
    End Function

#End Region

#Region "Discovery Integration"

    ''' <summary>
    ''' Detect provider type from OIDC discovery configuration returned directly
    ''' </summary>
    ''' <param name="discovery">OpenID Connect configuration</param>
    ''' <returns>Provider type (1=Okta, 2=Entra)</returns>
    Private Shared Function DetectProviderType(discovery As OpenIdConnectConfiguration) As Integer
        ' Matches substrings of the issuer, case-sensitively. An issuer that matches neither,
        ' or a missing one, falls back to 1, so an unknown provider is treated as Okta. Return
        ' values are the ProviderType numbers.
        If discovery.Issuer IsNot Nothing Then
            If discovery.Issuer.Contains("login.microsoftonline.com") OrElse discovery.Issuer.Contains("sts.windows.net") Then
                Return 2 ' Entra ID
            ElseIf discovery.Issuer.Contains(".okta.com") Then
                Return 1 ' Okta
            End If
        End If

        Return 1 ' Default to Okta
    End Function

    ''' <summary>
    ''' Extract the authority/tenant URL from the discovery response
    ''' </summary>
    ''' <param name="authorizationEndpoint">Authorization endpoint from discovery</param>
    ''' <returns>Base authority URL</returns>
    Private Shared Function ExtractAuthorityUrl(authorizationEndpoint As String) As String
        Try
            ' Empty or Nothing input gives an empty string rather than Nothing.
            If String.IsNullOrEmpty(authorizationEndpoint) Then
                Return ""
            End If

            ' Remove /authorize suffix to get the authority
            Dim authority = authorizationEndpoint.TrimEnd("/"c)
            ' Example: ".../oauth2/v1/authorize/" loses the trailing slash and then the
            ' suffix, giving ".../oauth2/v1". An endpoint with any other ending only loses
            ' trailing slashes.
            If authority.EndsWith("/authorize") Then
                authority = authority.Substring(0, authority.Length - "/authorize".Length)
            End If

            Return authority
        Catch ex As Exception
            ' Falls back to the endpoint as given.
            Return authorizationEndpoint
        End Try
    End Function

    ''' <summary>
    ''' Create a new provider config from discovery information
    ''' </summary>
    ''' <param name="discovery">OpenID Connect configuration</param>
    ''' <param name="discoveryUrl">Discovery endpoint URL</param>
    ''' <param name="providerName">Display name for provider</param>
    ''' <param name="clientId">OAuth client ID</param>
    ''' <param name="clientSecret">OAuth client secret (optional)</param>
    ''' <returns>New OAuthConfigData object</returns>
    Public Shared Function CreateFromDiscovery(
    discovery As OpenIdConnectConfiguration,
    discoveryUrl As String,
    providerName As String,
    clientId As String,
    clientSecret As String
) As OAuthConfigData
        ' The result keeps the default id, enabled False and no role mappings; it is not saved
        ' here.
        Try
            ' Detect provider type
            Dim providerTypeValue = DetectProviderType(discovery)

            ' Extract authority URL
            Dim authorityUrl = ExtractAuthorityUrl(discovery.AuthorizationEndpoint)

            ' Create the config object
            Return New OAuthConfigData() With {
            .Name = providerName,
            .provider_type = providerTypeValue,
            .discovery_url = cAuthHelpers.NormalizeDiscoveryUrl(discoveryUrl),
            .client_id = clientId,
            .client_secret = clientSecret
        }
        Catch ex As Exception
            Throw New Exception($"Failed to create provider config from discovery: {ex.Message}", ex)
        End Try
    End Function

    ''' <summary>
    ''' Validate and import a provider directly from a discovery URL
    ''' </summary>
    ''' <param name="discoveryUrl">OIDC discovery endpoint URL</param>
    ''' <param name="providerName">Display name</param>
    ''' <param name="clientId">OAuth client ID</param>
    ''' <param name="clientSecret">OAuth client secret</param>
    ''' <returns>OAuthConfigData or throws exception on failure</returns>
    Public Shared Async Function ImportFromDiscoveryUrlAsync(
    discoveryUrl As String,
    providerName As String,
    clientId As String,
    clientSecret As String
) As Task(Of OAuthConfigData)
        ' Any exception from the fetch is wrapped with the URL; CreateFromDiscovery runs only
        ' if the fetch returns without throwing.
        Try
            ' Validate discovery endpoint
            Dim discovery = Await cAuthHelpers.FetchOidcDiscoveryAsync(discoveryUrl)

            ' Create config from discovery
            Return CreateFromDiscovery(discovery, discoveryUrl, providerName, clientId, clientSecret)
        Catch ex As Exception
            Throw New Exception($"Failed to import from discovery URL '{discoveryUrl}': {ex.Message}", ex)
        End Try
    End Function

#End Region

#Region "ImportResult Class"

    ''' <summary>
    ''' Result of a provider import validation operation
    ''' </summary>
    Public Class ImportResult
        ''' <summary>
        ''' Errors starts as an empty list, so callers can add to it without a null check.
        ''' </summary>
        Public Property Success As Boolean
        Public Property Message As String
        Public Property ProvidersImported As Integer
        Public Property Errors As New List(Of String)()

    End Class

#End Region

End Class
