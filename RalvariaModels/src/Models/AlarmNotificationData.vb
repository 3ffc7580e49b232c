Imports System.Runtime.Serialization

''' <summary>
''' One alarm_notifications row: an alarm's text for one destination (an email address, a phone
''' number, or POPUP). notification_type is an ALARM_NOTIFICATION_TYPE; timestamp is when the
''' notification was made (UTC); sent_at stays empty until it is sent.
''' </summary>
<DataContract>
Public Class AlarmNotificationData
    Inherits BaseData

    <DataMember> Public destination As String = ""
    <DataMember> Public description As String = ""
    <DataMember> Public alarm_id As Integer = INVALID_ID
    <DataMember> Public alarm_source As String = ""
    <DataMember> Public alarm_source_type As Integer = INVALID_ID
    <DataMember> Public notification_type As Integer = 0
    <DataMember> Public retry_count As Integer = 0
    <DataMember> Public timestamp As Date = Date.UtcNow
    <DataMember> Public sent_at As Date?

    Public Sub New()
    End Sub

    Public Sub New(dr As DataRow)
        MyBase.New(dr)
    End Sub

    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        Dim cols = dr.Table.Columns
        If cols.Contains("destination") Then destination = NullToString(dr("destination"))
        If cols.Contains("description") Then description = NullToString(dr("description"))
        If cols.Contains("alarm_id") Then alarm_id = NullToInteger(dr("alarm_id"))
        If cols.Contains("alarm_source") Then alarm_source = NullToString(dr("alarm_source"))
        If cols.Contains("alarm_source_type") Then alarm_source_type = NullToInteger(dr("alarm_source_type"))
        If cols.Contains("notification_type") Then notification_type = NullToInteger(dr("notification_type"), 0)
        If cols.Contains("retry_count") Then retry_count = NullToInteger(dr("retry_count"), 0)
        If cols.Contains("timestamp") Then timestamp = NullToDate(dr("timestamp"))
        If cols.Contains("sent_at") Then sent_at = NullableToDate(dr("sent_at"))
    End Sub

    ''' <summary>The alarm_notifications columns a new row is inserted with, in the order of GetAlarmNotificationValues.</summary>
    Public Shared Function GetAlarmNotificationFields() As List(Of String)
        Return New List(Of String) From {"destination", "description", "alarm_id", "alarm_source", "alarm_source_type",
            "notification_type", "retry_count", "timestamp", "created_at", "updated_at"}
    End Function

    Public Function GetAlarmNotificationValues() As List(Of Object)
        Dim dtNow As New Date(Date.UtcNow.Ticks, DateTimeKind.Unspecified)
        Return New List(Of Object) From {destination, description, alarm_id, alarm_source, alarm_source_type,
            notification_type, retry_count, timestamp, dtNow, dtNow}
    End Function

    ''' <summary>One line of a notification message: the time (UTC) and the alarm's text.</summary>
    Public Overrides Function ToString() As String
        Return timestamp.ToString("yyyy-MM-dd HH:mm:ss") & " UTC - " & description
    End Function
End Class
