''' <summary>
''' Describes the muster_activities table. Column types come from the attributes and not the field
''' types: the String field visible becomes a non-null boolean that defaults to false, and timestamp
''' is plain VARCHAR(255). entry_granted defaults to true, which gives "NOT NULL DEFAULT 1" on SQL
''' Server.
''' </summary>
<DBTableVersion(iTableVersion:=3)>
Public Class MusterActivitiesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "muster_activities"
    End Function

    <DBTypeString>
    Public badge_no As String
    <DBTypeString>
    Public timestamp As String
    <DBTypeBoolean(bDefault:=False)>
    Public visible As String
    <DBTypeInteger>
    Public reader_id As Integer
    <DBTypeInteger>
    Public zone_start_id As Integer
    <DBTypeInteger>
    Public zone_end_id As Integer
    <DBTypeInteger>
    Public user_id As Integer
    <DBTypeString>
    Public host_name As String
    <DBTypeBoolean(bDefault:=False)>
    Public created_locally As Boolean
    <DBTypeInteger>
    Public muster_site_id As Integer
    <DBTypeBoolean(bDefault:=True)>
    Public entry_granted As Boolean
End Class
