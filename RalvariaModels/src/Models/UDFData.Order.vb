Imports System.Runtime.Serialization

''' <summary>The place of a user defined field in the client's lists (the guard client orders its UDFs by it).</summary>
Partial Public Class UDFData
    <DataMember> Public display_index As Integer
End Class
