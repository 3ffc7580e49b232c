''' <summary>
''' Describes the udfs table: a name and a show_globally flag with no default.
''' </summary>
<DBTableVersion(iTableVersion:=2)>
Public Class UdfsTable
    Inherits GenericTable
    Public Overrides Function getTableName() As String
        Return "udfs"
    End Function

    <DBTypeString>
    Public name As String
    <DBTypeBoolean>
    Public show_globally As Boolean
End Class
