Imports System.Runtime.Serialization

<DataContract>
Partial Public Class ZoneData
    Inherits BaseData
End Class
