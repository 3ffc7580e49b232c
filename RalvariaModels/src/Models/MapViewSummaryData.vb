Imports System.Runtime.Serialization

<DataContract>
Partial Public Class MapViewSummaryData
    Inherits BaseData
End Class
