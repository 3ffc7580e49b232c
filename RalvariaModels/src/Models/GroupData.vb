Imports System.Runtime.Serialization

<DataContract>
Partial Public Class GroupData
    Inherits BaseData
End Class
