''' <summary>
''' Describes the jobs table, with name and description text and integer company_id and
''' parent_job_id columns.
''' </summary>
Public Class JobsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "jobs"
    End Function
    <DBTypeString>
    Public name As String
    <DBTypeString>
    Public description As String
    <DBTypeInteger>
    Public company_id As Integer
    <DBTypeInteger>
    Public parent_job_id As Integer
End Class
