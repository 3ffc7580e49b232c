' Carries the outcome of a sign-in attempt as a serializable data contract: success or
' cancellation flags, the issued tokens with their lifetimes, the user's role data, and an error
' message with a status code.
Imports System.Runtime.Serialization
Imports Ralvaria.Models

<DataContract>
Public Class LoginResult
    <DataMember>
    Public Property Success As Boolean

    <DataMember>
    Public Property IsCancelled As Boolean

    <DataMember>
    Public Property AccessToken As String

    <DataMember>
    Public Property IdToken As String

    <DataMember>
    Public Property RefreshToken As String

    ''' <summary>
    ''' Defaults to Bearer, so a result built without setting it still reports a token type.
    ''' </summary>
    <DataMember>
    Public Property TokenType As String = "Bearer"

    <DataMember>
    Public Property ExpiresIn As Integer

    <DataMember>
    Public Property RefreshExpiresIn As Integer

    <DataMember>
    Public Property Login As LoggedInUserRoleData

    <DataMember>
    Public Property ErrorMessage As String

    <DataMember>
    Public Property Status As Integer

End Class
