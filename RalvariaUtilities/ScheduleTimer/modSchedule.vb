Namespace ScheduleTimer
    Public Module modSchedule
        ''' <summary>
        ''' Reads a schedule string of one or more "Base;Offset" pairs separated by "|", for example
        ''' "BySecond;15" or "Daily;06:00|Daily;18:00". Returns Nothing for an empty string; a pair
        ''' that doesn't parse throws.
        ''' </summary>
        Public Function BuildIntervalFromString(sInterval As String) As List(Of Schedule.ScheduledTime)
            If String.IsNullOrWhiteSpace(sInterval) Then Return Nothing
            Dim lst As New List(Of Schedule.ScheduledTime)
            For Each sPart In sInterval.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim pair = sPart.Split(";"c)
                lst.Add(New Schedule.ScheduledTime(pair(0), If(pair.Length > 1, pair(1), "")))
            Next
            Return lst
        End Function
    End Module
End Namespace
