Imports System.Runtime.Serialization

<DataContract>
Partial Public Class BadgeActivityData
    Inherits BaseData
End Class
