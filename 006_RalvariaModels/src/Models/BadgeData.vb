Imports System.Runtime.Serialization

''' <summary>A badge row: its number as read from the card.</summary>
<DataContract>
Partial Public Class BadgeData
    Inherits BaseData

    <DataMember>
    Public badge_no As String = ""

    Public Sub New()
    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub

    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        If dr.Table.Columns.Contains("badge_no") Then badge_no = NullToString(dr("badge_no"))
    End Sub
End Class
