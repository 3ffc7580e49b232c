Imports System.Runtime.Serialization

<DataContract>
Partial Public Class MusterData
    Inherits BaseData
End Class
