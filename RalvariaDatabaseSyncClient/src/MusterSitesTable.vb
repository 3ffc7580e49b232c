''' <summary>
''' Describes the muster_sites table, which adds a VARCHAR(255) name to the inherited columns.
''' </summary>
Public Class MusterSitesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "muster_sites"
    End Function
    <DBTypeString>
    Public name As String
End Class
