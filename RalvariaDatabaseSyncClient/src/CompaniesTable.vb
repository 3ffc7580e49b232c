''' <summary>
''' Describes the companies table: a company name and a flag for whether items may be issued to it.
''' </summary>
Public Class CompaniesTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "companies"
    End Function
    <DBTypeString>
    Public name As String
    <DBTypeBoolean>
    Public can_issue_to As Boolean
End Class
