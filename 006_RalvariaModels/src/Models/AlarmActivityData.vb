Imports System.Runtime.Serialization

''' <summary>
''' One alarm_activities row. user_id is set only for muster alarms that concern one user; -1 means none.
''' </summary>
<DataContract>
Public Class AlarmActivityData
    Inherits BaseData

    <DataMember> Public description As String = ""
    <DataMember> Public source As String = ""
    <DataMember> Public source_type As Integer = INVALID_ID
    <DataMember> Public timestamp As Date
    <DataMember> Public reader_id As Integer = INVALID_ID
    <DataMember> Public door_id As Integer = INVALID_ID
    <DataMember> Public enter_exit As Integer = INVALID_ID
    <DataMember> Public gps_location As String = ""
    <DataMember> Public user_id As Integer = INVALID_ID

    Public Sub New()
    End Sub

    Public Sub New(dr As DataRow)
        MyBase.New(dr)
    End Sub

    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        Dim cols = dr.Table.Columns
        If cols.Contains("description") Then description = NullToString(dr("description"))
        If cols.Contains("source") Then source = NullToString(dr("source"))
        If cols.Contains("source_type") Then source_type = NullToInteger(dr("source_type"))
        If cols.Contains("timestamp") Then timestamp = NullToDate(dr("timestamp"))
        If cols.Contains("reader_id") Then reader_id = NullToInteger(dr("reader_id"))
        If cols.Contains("door_id") Then door_id = NullToInteger(dr("door_id"))
        If cols.Contains("enter_exit") Then enter_exit = NullToInteger(dr("enter_exit"))
        If cols.Contains("gps_location") Then gps_location = NullToString(dr("gps_location"))
        If cols.Contains("user_id") Then user_id = NullToInteger(dr("user_id"))
    End Sub
End Class
