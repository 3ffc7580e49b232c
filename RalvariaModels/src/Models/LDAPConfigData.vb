Imports System.Runtime.Serialization
Imports System.Web.Script.Serialization

''' <summary>
''' A row of ldap_configs: the directory server, the service account that searches it, and
''' group_mappings, a JSON object of directory group GUID to role id.
''' </summary>
<DataContract>
Public Class LDAPConfigData
    Inherits BaseData

    <DataMember> Public Name As String
    <DataMember> Public enabled As Boolean
    <DataMember> Public host As String
    <DataMember> Public port As Integer = 389
    <DataMember> Public base_dn As String
    <DataMember> Public use_tls As Boolean
    <DataMember> Public use_ssl As Boolean
    <DataMember> Public username As String
    <DataMember> Public password As String
    <DataMember> Public group_mappings As String

    Public Sub New()
    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub

    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        Name = NullToString(dr("name"))
        enabled = NullToBool(dr("enabled"))
        host = NullToString(dr("host"))
        port = NullToInteger(dr("port"), 389)
        base_dn = NullToString(dr("base_dn"))
        use_tls = NullToBool(dr("use_tls"))
        use_ssl = NullToBool(dr("use_ssl"))
        username = NullToString(dr("username"))
        password = NullToString(dr("password"))
        group_mappings = NullToString(dr("group_mappings"))
    End Sub

    ''' <summary>Directory group GUID (Guid.ToString form) to role id; empty when none are set.</summary>
    Public Function GetGroupMappings() As Dictionary(Of String, Integer)
        If String.IsNullOrWhiteSpace(group_mappings) Then Return New Dictionary(Of String, Integer)
        Return New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Integer))(group_mappings)
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
