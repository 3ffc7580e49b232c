Imports System.Runtime.Serialization

<DataContract>
Partial Public Class UDFData
    Inherits BaseData
End Class
