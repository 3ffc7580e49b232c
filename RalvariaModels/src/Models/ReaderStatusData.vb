Imports System.Runtime.Serialization

<DataContract>
Partial Public Class ReaderStatusData
    Inherits BaseData
End Class
