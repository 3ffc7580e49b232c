''' <summary>
''' Describes the users_pictures table, a picture keyed by user_id in an IMAGE or BLOB column. The
''' table is excluded from sync.
''' </summary>
<DBTableVersion(iTableVersion:=2)>
Public Class UsersPicturesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "users_pictures"
    End Function
    Public Overrides Function IsSyncTable() As Boolean
        Return False
    End Function
    <DBTypeInteger>
    Public user_id As Integer
    <DBTypeImage>
    Public picture As Image
End Class
