Imports System.Runtime.Serialization

''' <summary>An activity row (a badge read at a reader).</summary>
<DataContract>
Partial Public Class ActivityData
    Inherits BaseData
End Class
