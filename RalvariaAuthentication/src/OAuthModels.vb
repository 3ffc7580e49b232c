' Data contracts for two OAuth reply shapes, one for starting a sign-in and one for polling its
' outcome; each property name, with its underscores, is the serialized member name.
Imports System.Runtime.Serialization
Imports Ralvaria.Models

<DataContract()>
Public Class OAuthInitiateResponse
    <DataMember> Public Property success As Boolean
    <DataMember> Public Property status As Integer
    <DataMember> Public Property message As String
    <DataMember> Public Property access_token As String
    <DataMember> Public Property token_type As String
    <DataMember> Public Property expires_in As String
    <DataMember> Public Property login As LoggedInUserRoleData
    ''' <summary>
    ''' Brackets escape the Visual Basic keyword Error, while the serialized name stays error.
    ''' </summary>
    <DataMember> Public Property [error] As String
End Class

<DataContract()>
Public Class OAuthPollResponse
    <DataMember> Public Property status As Integer
    <DataMember> Public Property access_token As String
    <DataMember> Public Property [error] As String
    <DataMember> Public Property login_id As Integer
    <DataMember> Public Property username As String
    <DataMember> Public Property email As String
End Class
