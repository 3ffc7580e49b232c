' Describes the users table of names, role, employee number, company and three nullable flags.
Imports Ralvaria.Utilities

<DBTableVersion(iTableVersion:=2)>
Public Class UsersTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "users"
    End Function

    <DBTypeString>
    Public first_name As String

    <DBTypeString>
    Public last_name As String

    ''' <summary>
    ''' iSize:=55 shortens this column and employee_no to VARCHAR(55), while first and last names
    ''' keep the 255 default.
    ''' </summary>
    <DBTypeString(iSize:=55)>
    Public mi_name As String

    <DBTypeInteger>
    Public role_id As Integer

    <DBTypeString(iSize:=55)>
    Public employee_no As String

    <DBTypeInteger>
    Public company_id As Integer

    <DBTypeBoolean>
    Public is_host As Boolean

    <DBTypeBoolean>
    Public is_visitor As Boolean

    <DBTypeBoolean>
    Public created_locally As Boolean

End Class
