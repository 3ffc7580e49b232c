' Adds the name fields to UserData; both start as empty strings, not Nothing.
Imports System.Runtime.Serialization

Partial Public Class UserData
    <DataMember> Public first_name As String = ""
    <DataMember> Public last_name As String = ""
End Class
