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
End Class
