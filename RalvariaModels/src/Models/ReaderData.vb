Imports System.Runtime.Serialization

<DataContract>
Partial Public Class ReaderData
    Inherits BaseData
End Class
