Imports System.Runtime.Serialization

''' <summary>One of the ten user-defined field settings (UDF1 to UDF10) as an object.</summary>
<DataContract>
Partial Public Class UDFWithType
    <DataMember> Public Name As String = ""

    Public Sub New(sName As String)
        Name = If(sName, "")
    End Sub
End Class
