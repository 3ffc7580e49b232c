Namespace Forms
    ''' <summary>
    ''' The date ranges a report can be run over; CUSTOM takes the dates the user picks.
    ''' </summary>
    Public Enum DATE_RANGES
        TODAY = 0
        YESTERDAY = 1
        WEEK = 2
        LASTWEEK = 3
        MONTH = 4
        LASTMONTH = 5
        YEAR = 6
        CUSTOM = 7
    End Enum
End Namespace
