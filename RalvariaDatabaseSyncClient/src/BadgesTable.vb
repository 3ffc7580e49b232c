' Maps the badges table, which links a badge number to a user_id and a badge_type_id stored as
' integers.
Imports Ralvaria.Utilities

<DBTableVersion(iTableVersion:=2)>
Public Class BadgesTable
    Inherits GenericTable

    Public Overrides Function getTableName() As String
        Return "badges"
    End Function

    <DBTypeInteger>
    Public user_id As Integer

    <DBTypeString>
    Public badge_no As String

    ''' <summary>
    ''' iSize:=55 makes this column VARCHAR(55) instead of the default 255.
    ''' </summary>
    <DBTypeString(iSize:=55)>
    Public facility_code As String

    <DBTypeString>
    Public invalid As String

    <DBTypeInteger>
    Public badge_type_id As Integer
End Class
