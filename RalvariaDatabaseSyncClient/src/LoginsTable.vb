''' <summary>
''' Describes the logins table, which links a user_id to a client_settings_id, both stored as
''' integers.
''' </summary>
<DBTableVersion(iTableVersion:=1)>
Public Class LoginsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "logins"
    End Function

    <DBTypeInteger>
    Public user_id As Integer

    <DBTypeInteger>
    Public client_settings_id As Integer
End Class
