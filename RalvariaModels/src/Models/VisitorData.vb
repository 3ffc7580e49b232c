Imports System.Runtime.Serialization

<DataContract>
Partial Public Class VisitorData
    Inherits BaseData
End Class
