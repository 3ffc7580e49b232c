Imports System.Runtime.Serialization

<DataContract>
Partial Public Class UserLastZoneData
    Inherits BaseData
End Class
