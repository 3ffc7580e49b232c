Imports System.Runtime.Serialization
Imports Ralvaria.Forms

''' <summary>
''' The values a report runs with: its date range, start_date inclusive and end_date exclusive.
''' </summary>
<DataContract>
Public Class XPRReportValues
    <DataMember> Public date_range As DATE_RANGES = DATE_RANGES.TODAY
    <DataMember> Public start_date As Date = Today
    <DataMember> Public end_date As Date = Today.AddDays(1)

    ''' <summary>
    ''' Sets the dates of a range counted from today; CUSTOM keeps the dates already set.
    ''' </summary>
    Public Sub SetDateRange(ByVal range As DATE_RANGES)
        date_range = range
        Dim dToday As Date = Today
        Dim dWeek As Date = dToday.AddDays(-((7 + dToday.DayOfWeek - Globalization.CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek) Mod 7))
        Select Case range
            Case DATE_RANGES.TODAY
                start_date = dToday : end_date = dToday.AddDays(1)
            Case DATE_RANGES.YESTERDAY
                start_date = dToday.AddDays(-1) : end_date = dToday
            Case DATE_RANGES.WEEK
                start_date = dWeek : end_date = dWeek.AddDays(7)
            Case DATE_RANGES.LASTWEEK
                start_date = dWeek.AddDays(-7) : end_date = dWeek
            Case DATE_RANGES.MONTH
                start_date = New Date(dToday.Year, dToday.Month, 1) : end_date = start_date.AddMonths(1)
            Case DATE_RANGES.LASTMONTH
                end_date = New Date(dToday.Year, dToday.Month, 1) : start_date = end_date.AddMonths(-1)
            Case DATE_RANGES.YEAR
                start_date = New Date(dToday.Year, 1, 1) : end_date = start_date.AddYears(1)
        End Select
    End Sub
End Class
