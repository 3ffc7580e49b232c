Imports System.Runtime.Serialization

<DataContract>
Partial Public Class PictureData
    Inherits BaseData
End Class
