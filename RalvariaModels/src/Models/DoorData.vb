Imports System.Runtime.Serialization

<DataContract>
Partial Public Class DoorData
    Inherits BaseData
End Class
