' Holds one OAuth provider record loaded from a DataRow. Its role mappings are kept in two forms:
' a JSON string in role_mappings and a parsed string-to-integer dictionary. Fill reads each column
' with a default for nulls and then rebuilds the dictionary from the JSON. SetRoleMappings updates
' both forms together, so callers should use it rather than assigning either side alone.
Imports System.Runtime.Serialization
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Namespace Global.Ralvaria.Authentication

<ParentTable("oauth_providers", "name", "name")>
<DataContract>
Public Class OAuthConfigData
    Inherits BaseData

    <DataMember>
    Public Name As String

    <DataMember>
    Public enabled As Boolean

    <DataMember>
    Public provider_type As Integer 'Okta = 1, EntraID = 2

    <DataMember>
    Public discovery_url As String

    <DataMember>
    <FieldNotSynchronized>
    Private issuer_url As String

    <DataMember>
    <FieldNotSynchronized>
    Private authority_url As String

    <DataMember>
    Public client_id As String

    <DataMember>
    Public client_secret As String

    <DataMember>
    Public role_mappings As String

    <FieldNotSynchronized>
    <DataMember>
    Private m_dRoleMappings As Dictionary(Of String, Integer)

    Public Enum ProviderType
        None = 0
        Okta = 1
        Entra = 2
    End Enum

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Me.Fill(dr)
    End Sub

    Public Overrides Sub Fill(drAct As DataRow)

        MyBase.Fill(drAct)
        Name = NullToString(drAct("name"), "")
        enabled = NullToBool(drAct("enabled"), False)
        ' A null provider_type becomes -1, which matches no ProviderType value; ValidateProvider
        ' rejects it, and the exporter writes it as EntraID.
        provider_type = NullToInteger(drAct("provider_type"), -1)
        discovery_url = NullToString(drAct("discovery_url"), "")
        client_id = NullToString(drAct("client_id"), "")
        client_secret = NullToString(drAct("client_secret"), "")
        role_mappings = NullToString(drAct("role_mappings"), "")
        CreateRoleMappings()
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Public Sub CreateRoleMappings()

        If String.IsNullOrEmpty(role_mappings) Then
            m_dRoleMappings = Nothing
        Else
            ' Malformed JSON makes the deserializer throw, and the exception propagates out of
            ' Fill.
            Me.m_dRoleMappings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Integer))(role_mappings)
        End If
    End Sub

    Public Function GetRoleMappings() As Dictionary(Of String, Integer)
        Return m_dRoleMappings
    End Function

    Public Sub SetRoleMappings(mappings As Dictionary(Of String, Integer))
        m_dRoleMappings = mappings
        ' An empty dictionary is stored as Nothing text, so after a reload through Fill the
        ' dictionary comes back as Nothing rather than empty.
        If mappings Is Nothing OrElse mappings.Count = 0 Then
            role_mappings = Nothing
        Else
            role_mappings = Newtonsoft.Json.JsonConvert.SerializeObject(mappings)
        End If
    End Sub

    Public Overrides Function GetSingularName() As String
        Return "OAuth Provider Config"
    End Function

    Public Overrides Function GetPluralName() As String
        Return "OAuth Provider Configs"
    End Function

End Class

End Namespace
