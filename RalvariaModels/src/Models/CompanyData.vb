Imports System.Runtime.Serialization

<DataContract>
Partial Public Class CompanyData
    Inherits BaseData
End Class
