''' <summary>
''' Describes the logins_ntids table, which pairs a login_id integer with ntid and sid strings of up
''' to 255 characters.
''' </summary>
<DBTableVersion(iTableVersion:=2)>
Public Class LoginsNtidsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "logins_ntids"
    End Function
    <DBTypeInteger>
    Public login_id As Integer
    <DBTypeString>
    Public ntid As String
    <DBTypeString>
    Public sid As String
End Class
