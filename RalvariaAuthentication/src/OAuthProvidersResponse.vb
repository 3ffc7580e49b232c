' Data contracts for a list of OAuth providers, each with its identifier, type, discovery URL,
' client id and enabled flag.
Imports System.Runtime.Serialization

<DataContract()>
Public Class OAuthProvidersResponse
    <DataMember> Public Property providers As List(Of OAuthProviderInfo)
End Class

<DataContract()>
Public Class OAuthProviderInfo
    <DataMember> Public Property id As Integer
    <DataMember> Public Property name As String
    <DataMember> Public Property provider_type As Integer
    <DataMember> Public Property discovery_url As String
    <DataMember> Public Property client_id As String
    <DataMember> Public Property enabled As Boolean

    ''' <summary>
    ''' Lets list controls and debug views show the provider by its name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return name
    End Function
End Class
