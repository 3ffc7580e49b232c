Imports System.Runtime.Serialization

<DataContract>
Partial Public Class EventData
    Inherits BaseData
End Class
