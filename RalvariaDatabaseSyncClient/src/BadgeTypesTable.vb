''' <summary>
''' Describes the badge_types table: a name column plus four flags, each created as a non-null
''' boolean column that defaults to false through its bDefault argument.
''' </summary>
Public Class BadgeTypesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "badge_types"
    End Function
    <DBTypeString>
    Public name As String
    <DBTypeBoolean(bDefault:=False)>
    Public is_uhf As Boolean
    <DBTypeBoolean(bDefault:=False)>
    Public temporary As Boolean
    <DBTypeBoolean(bDefault:=False)>
    Public visitor As Boolean
    <DBTypeBoolean(bDefault:=False)>
    Public guest As Boolean
End Class
