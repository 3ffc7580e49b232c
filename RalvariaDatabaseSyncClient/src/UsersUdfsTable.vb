''' <summary>
''' Describes the users_udfs table, which stores value and status strings for a user_id and udf_id
''' pair; created_locally defaults to false.
''' </summary>
<DBTableVersion(iTableVersion:=1)>
Public Class UsersUdfsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "users_udfs"
    End Function

    <DBTypeInteger>
    Public user_id As Integer

    <DBTypeInteger>
    Public udf_id As Integer

    <DBTypeString>
    Public value As String

    <DBTypeString>
    Public status As String
    <DBTypeBoolean(bDefault:=False)>
    Public created_locally As Boolean
End Class
