''' <summary>
''' Holds the alarm enumerations and a display-name lookup for source types. AlarmQueue stores
''' ALARM_SOURCE_TYPE values on each record and compares them against the numbers 1 and 3.
''' </summary>
Public Module modAlarms
    ''' <summary>
    ''' Flag values can be combined; for example EMAIL Or SMS gives 5.
    ''' </summary>
    <Flags>
    Public Enum ALARM_NOTIFICATION_TYPE
        NONE = 0
        EMAIL = 1
        POPUP = 2
        SMS = 4
    End Enum

    Public Enum ALARM_NOTIFICATION_RESULT
        NONE = -1
        SUCCESS = 0
        SEND_ERROR = 1
        DATA_ERROR = 2
        DATABASE_CONNECTION_ERROR = 3
        OTHER_ERROR = 4
    End Enum

    Public Enum ALARM_SOURCE_TYPE
        NONE = -1
        RFID = 0
        MUSTER = 1
        DATA_MANAGER = 2
        MUSTER_CANCELLED = 3
        PANIC = 4
        HANDHELD_OFFLINE = 5
        BATTERY = 6
    End Enum

    ''' <summary>
    ''' Maps each defined source type to a display name. Any undefined value, such as 7, falls to
    ''' "Other".
    ''' </summary>
    Public Function GetAlarmSourceName(ByVal iSource As ALARM_SOURCE_TYPE) As String
        Dim sOut As String = ""

        Select Case iSource
            Case ALARM_SOURCE_TYPE.NONE
                sOut = "None"
            Case ALARM_SOURCE_TYPE.RFID
                sOut = "RFID"
            Case ALARM_SOURCE_TYPE.MUSTER
                sOut = "Muster"
            Case ALARM_SOURCE_TYPE.DATA_MANAGER
                sOut = "Data Manager"
            Case ALARM_SOURCE_TYPE.MUSTER_CANCELLED
                sOut = "Canceled Muster"
            Case ALARM_SOURCE_TYPE.PANIC
                sOut = "Panic"
            Case ALARM_SOURCE_TYPE.HANDHELD_OFFLINE
                sOut = "Handheld Offline"
            Case ALARM_SOURCE_TYPE.BATTERY
                sOut = "Battery"
            Case Else
                sOut = "Other"
        End Select

        Return sOut
    End Function
End Module
