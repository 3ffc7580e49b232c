' Describes the versions table of name and version strings. It is enabled on construction and
' excluded from sync.
Imports Ralvaria.Utilities

Public Class VersionsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "versions"
    End Function

    <DBTypeString>
    Public name As String
    <DBTypeString(iSize:=255)>
    Public version As String
    Public Overrides Function IsSyncTable() As Boolean
        Return False
    End Function
    Public Sub New()
        IsEnabled = True
    End Sub
End Class
