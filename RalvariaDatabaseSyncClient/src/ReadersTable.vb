''' <summary>
''' Describes the readers table, with name, guid, created_locally, profile and door columns. Unlike
''' most tables, it sets IsEnabled to True when constructed.
''' </summary>
<DBTableVersion(iTableVersion:=1)>
Public Class ReadersTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "readers"
    End Function

    <DBTypeString>
    Public name As String
    <DBTypeString>
    Public guid As String
    <DBTypeBoolean>
    Public created_locally As Boolean
    <DBTypeInteger>
    Public profile_id As Integer
    <DBTypeInteger>
    Public door_id As Integer
    Public Sub New()
        IsEnabled = True
    End Sub
End Class
