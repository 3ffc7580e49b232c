' Maps OAuthConfigData to and from a portable JSON shape with snake_case property names.
' ProviderExportContainer wraps a list of these with a version string for batch files. The
' provider type is written as text rather than the stored integer.
Imports Newtonsoft.Json
Imports Ralvaria.Utilities

Public Class ProviderExportData

    <JsonProperty("name")>
    Public Property Name As String

    <JsonProperty("provider_type")>
    Public Property ProviderType As String

    <JsonProperty("discovery_url")>
    Public Property DiscoveryUrl As String

    <JsonProperty("client_id")>
    Public Property ClientId As String

    ''' <summary>
    ''' Copied unchanged in both directions; the sanitized exporters overwrite it with a placeholder
    ''' after this mapping.
    ''' </summary>
    <JsonProperty("client_secret")>
    Public Property ClientSecret As String ' Optional - can be encrypted

    ''' <summary>
    ''' Convert export data back to OAuthConfigData object
    ''' </summary>
    Public Function ToOAuthConfigData(id As Integer) As OAuthConfigData
        Dim config As New OAuthConfigData()

        ' The id comes from the caller, not the JSON; the batch importer numbers entries from 0 in
        ' list order.
        config.id = id
        config.Name = Me.Name
        ' Only "okta", in any letter case, gives 1. Any other text gives 2, including EntraID,
        ' empty text or a missing value, because a null ProviderType makes the comparison False.
        config.provider_type = If(Me.ProviderType?.ToLower() = "okta", 1, 2)
        config.discovery_url = Me.DiscoveryUrl
        config.client_id = Me.ClientId
        config.client_secret = Me.ClientSecret

        Return config
    End Function

    ''' <summary>
    ''' Create export data from OAuthConfigData object
    ''' </summary>
    Public Shared Function FromOAuthConfigData(config As OAuthConfigData) As ProviderExportData
        ' Any provider_type other than Okta (1) is written as EntraID, so a None or -1 type
        ' exports as EntraID and reads back as 2.
        Return New ProviderExportData() With {
        .Name = config.Name,
        .ProviderType = If(config.provider_type = OAuthConfigData.ProviderType.Okta, "Okta", "EntraID"),
        .DiscoveryUrl = config.discovery_url,
        .ClientId = config.client_id,
        .ClientSecret = config.client_secret
    }
    End Function

End Class

''' <summary>
''' Container for exporting/importing multiple providers at once
''' </summary>
Public Class ProviderExportContainer
    <JsonProperty("version")>
    Public Property Version As String = "1.0"

    <JsonProperty("providers")>
    Public Property Providers As New List(Of ProviderExportData)()

End Class
