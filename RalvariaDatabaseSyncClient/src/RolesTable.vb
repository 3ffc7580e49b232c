''' <summary>
''' Describes the roles table: a name capped at VARCHAR(55) and a nullable is_admin flag.
''' </summary>
<DBTableVersion(iTableVersion:=1)>
Public Class RolesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "roles"
    End Function

    <DBTypeString(iSize:=55)>
    Public name As String
    <DBTypeBoolean>
    Public is_admin As Boolean
End Class
