''' <summary>
''' Describes the users_last_zone table, which records for each user_id the current zone with its
''' timestamp and the last reader seen with its timestamp. Both times are DATETIME2 or TICKS
''' columns.
''' </summary>
<DBTableVersion(iTableVersion:=1)>
Public Class UsersLastZoneTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "users_last_zone"
    End Function
    <DBTypeInteger>
    Public user_id As Integer
    <DBTypeInteger>
    Public zone_id As Integer
    <DBTypeDateTime>
    Public current_zone_timestamp As DateTime
    <DBTypeInteger>
    Public last_seen_reader_id As Integer
    <DBTypeDateTime>
    Public last_seen_timestamp As DateTime
    <DBTypeBoolean>
    Public created_locally As Boolean
End Class
