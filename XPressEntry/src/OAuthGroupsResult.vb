' Data contracts for a group lookup: a result with a success flag, error text and a list of
' groups, each with an id, display name and description.
Imports System.Runtime.Serialization

Namespace Global.Ralvaria.Authentication

    ''' <summary>An identity provider's groups as the service hands them to a client.</summary>
    <DataContract>
    Public Class OAuthGroupsResult
        <DataMember> Public Property Success As Boolean
        <DataMember> Public Property ErrorMessage As String
        ''' <summary>
        ''' A newly built result starts with an empty list, not Nothing, so groups can be added at
        ''' once.
        ''' </summary>
        <DataMember> Public Property Groups As New List(Of OAuthGroupInfo)
    End Class

    <DataContract>
    Public Class OAuthGroupInfo
        <DataMember> Public Property Id As String
        <DataMember> Public Property DisplayName As String
        <DataMember> Public Property Description As String
    End Class

End Namespace
