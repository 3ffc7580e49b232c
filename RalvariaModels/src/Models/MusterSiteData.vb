Imports System.Runtime.Serialization

<DataContract>
Partial Public Class MusterSiteData
    Inherits BaseData
End Class
