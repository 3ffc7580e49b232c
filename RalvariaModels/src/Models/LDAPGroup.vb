' Turns one directory search result into a group. Each attribute is read as a list of strings, and
' an absent attribute gives an empty list. The GUID is taken from objectGUID whether it arrives as
' binary or as text. ToString shows the common name, which is Nothing when the result has no cn.
Imports System.DirectoryServices
Imports System.Runtime.Serialization

''' <summary>A directory group from a search result: its name, GUID, members and parent groups.</summary>
<DataContract>
Public Class LDAPGroup
    <DataMember> Public Property Cn As String
    <DataMember> Public Property DistinguishedName As String
    <DataMember> Public Property GUID As Guid
    <DataMember> Public Property Member As New List(Of String)
    <DataMember> Public Property MemberOf As New List(Of String)

    Public Sub New()
    End Sub

    Public Sub New(result As SearchResult)
        Cn = Values(result, "cn").FirstOrDefault()
        ' FirstOrDefault gives Nothing when distinguishedName is absent, so the result's Path
        ' stands in for it.
        DistinguishedName = If(Values(result, "distinguishedName").FirstOrDefault(), result.Path)
        Member = Values(result, "member")
        MemberOf = Values(result, "memberOf")
        If result.Properties.Contains("objectGUID") AndAlso result.Properties("objectGUID").Count > 0 Then
            ' objectGUID is binary; a directory that hands it over as text gives the GUID's text form.
            Dim v As Object = result.Properties("objectGUID")(0)
            If TypeOf v Is Byte() Then
                ' The Guid constructor needs exactly 16 bytes; its ToString form is the key shape
                ' GetGroupMappings uses.
                GUID = New Guid(CType(v, Byte()))
            Else
                ' On text that doesn't parse, TryParse leaves GUID as Guid.Empty.
                Guid.TryParse(v.ToString(), GUID)
            End If
        End If
    End Sub

    Private Shared Function Values(result As SearchResult, sName As String) As List(Of String)
        If Not result.Properties.Contains(sName) Then Return New List(Of String)
        Return result.Properties(sName).Cast(Of Object).Select(Function(o) o.ToString()).ToList()
    End Function

    Public Overrides Function ToString() As String
        Return Cn
    End Function
End Class
