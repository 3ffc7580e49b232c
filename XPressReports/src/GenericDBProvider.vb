' Returns the DataTable of ADO.NET provider factories registered on the machine, as reported by
' DbProviderFactories.GetFactoryClasses.
Option Strict On

Imports System.Data.Common

Public Class GenericDBProvider
    'http://msdn.microsoft.com/en-us/library/dd0w4a2z.aspx'

    Public Shared Function GetProviderFactoryClasses() As DataTable
        Dim dt As DataTable = DbProviderFactories.GetFactoryClasses()

        For Each dr As DataRow In dt.Rows
            For Each dc As DataColumn In dt.Columns
            Next
        Next

        Return dt
    End Function
End Class
