Imports System.Runtime.Serialization

<DataContract>
Partial Public Class ReaderLocationData
    Inherits BaseData
End Class
