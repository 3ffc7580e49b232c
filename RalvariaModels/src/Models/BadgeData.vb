Imports System.Runtime.Serialization

''' <summary>A badge row: its number as read from the card.</summary>
<DataContract>
Partial Public Class BadgeData
    Inherits BaseData

    <DataMember>
    Public badge_no As String = ""

    Public Sub New()
    End Sub
End Class
