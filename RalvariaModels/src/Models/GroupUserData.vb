Imports System.Runtime.Serialization

<DataContract>
Partial Public Class GroupUserData
    Inherits BaseData
End Class
