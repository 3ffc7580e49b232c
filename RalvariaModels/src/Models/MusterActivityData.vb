Imports System.Runtime.Serialization

<DataContract>
Partial Public Class MusterActivityData
    Inherits BaseData
End Class
