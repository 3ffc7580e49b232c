' Loads a roles row. Col returns Nothing for a column the query left out, so each field gets what
' the NullTo helpers give for a missing value instead of dr(name) throwing.
Imports System.Runtime.Serialization

''' <summary>A row of roles: its name and the rights that rank it.</summary>
<DataContract>
Public Class RoleData
    Inherits BaseData

    <DataMember> Public name As String
    <DataMember> Public is_admin As Boolean
    <DataMember> Public can_view_records As Boolean
    <DataMember> Public can_edit_records As Boolean
    <DataMember> Public can_add_records As Boolean
    <DataMember> Public can_delete_records As Boolean

    Public Sub New()
    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub

    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        name = NullToString(Col(dr, "name"))
        is_admin = NullToBool(Col(dr, "is_admin"))
        can_view_records = NullToBool(Col(dr, "can_view_records"))
        can_edit_records = NullToBool(Col(dr, "can_edit_records"))
        can_add_records = NullToBool(Col(dr, "can_add_records"))
        can_delete_records = NullToBool(Col(dr, "can_delete_records"))
    End Sub

    ''' <summary>
    ''' dr(sName) throws ArgumentException for an unknown column, hence the Contains check.
    ''' </summary>
    Private Shared Function Col(dr As DataRow, sName As String) As Object
        Return If(dr.Table.Columns.Contains(sName), dr(sName), Nothing)
    End Function
End Class
