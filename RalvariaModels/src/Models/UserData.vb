Imports System.Runtime.Serialization

<DataContract>
Partial Public Class UserData
    Inherits BaseData
End Class
