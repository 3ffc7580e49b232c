''' <summary>
''' Holds the shared data types that describe RFID readers, their antennas and the activities they
''' report, plus one process-wide callback slot. RecentActivity is built from a clsRFIDTag and a
''' reader ID, and its TimeStamp setter also fills the millisecond value the first time it yields a
''' nonzero result. SaveMemoryEventCallback is a public module field, so every piece of code in the
''' process reads and replaces the same handler. The other classes hold only fields, apart from
''' constructors and property accessors.
''' </summary>
Public Module modXPEXPTSharedRFID
    ''' <summary>
    ''' Stays Nothing until a handler is assigned.
    ''' </summary>
    Public SaveMemoryEventCallback As SaveMemoryEvent = Nothing

    ''' <summary>
    ''' Handlers receive a reader ID, a byte array and an activity count. baMemory is passed ByVal,
    ''' so a handler cannot replace the caller's array reference, though it can still change the
    ''' array's elements.
    ''' </summary>
    Public Delegate Sub SaveMemoryEvent(iRFIDReaderID As Integer, ByVal baMemory() As Byte, iLastNumberOfActivities As Integer)

    ''' <summary>
    ''' Per-antenna settings. liModes starts as an empty list on each new instance, so callers can
    ''' add modes without creating the list first.
    ''' </summary>
    Public Class RFIDAntennaInfo
        Public AntennaPort As Integer
        Public Power As Integer
        Public ReaderID As Integer
        Public LocationID As Integer
        Public LocationType As ANTENNA_LOCATION_TYPES
        Public liModes As New Generic.List(Of Integer)
        Public bProcessAsTrend As Boolean
        Public bProcessActivitiesTwice As Boolean
        Public bOnlyKnownTags As Boolean
        Public ReaderType As RFID_READER_TYPES
        Public bSingleTagMode As Boolean
    End Class

    ''' <summary>
    ''' Per-reader settings. lAntennaInfo and FreedomMemory start as Nothing and must be assigned
    ''' before use. bIsR6000 starts False.
    ''' </summary>
    Public Class RFIDReaderInfo
        Public iRFIDReaderID As Integer
        Public iConnectionType As Integer
        Public sIPAddress As String
        Public iTCPPort As Integer
        Public iComPort As Integer
        Public iBaudRate As Integer
        Public iWaitToSendAlarmMS As Integer
        Public sReaderName As String
        Public bEnabled As Boolean
        Public sUsername As String
        Public sPassword As String
        Public iSession As Integer
        Public iSearchMode As Integer
        Public iReaderMode As Integer
        Public bSingleTagMode As Boolean
        Public iRebootAfterFailures As Integer
        Public iBadgeAllocation As Integer
        Public iKeepAliveTimeout As Integer
        Public iLinkDownThreshold As Integer
        Public bQueryMode As Boolean
        Public iTypeId As RFID_READER_TYPES
        Public bOnlyKnownTags As Integer
        Public lAntennaInfo As List(Of RFIDAntennaInfo)
        Public iTagCollectionInterval As Integer
        Public FreedomMemory As Byte()
        Public iLastReadByte As Integer
        Public DaysBetweenPurge As Integer
        Public FreedomVersionOld As Boolean
        Public iSecondsUntilUpdatePersonel As Integer
        Public iNumberofMillisecondsVendGate As Integer
        Public bIsR6000 As Boolean = False
    End Class

    Public Class RecentActivity
        Public RFIDReaderID As Integer
        Private dFirstSeen As DateTime
        Public Property FirstSeen() As DateTime
            Get
                Return dFirstSeen
            End Get
            Set(ByVal value As DateTime)
                dFirstSeen = value
            End Set
        End Property
        Private m_dt As DateTime
        Public Property TimeStamp() As DateTime
            Get
                Return m_dt
            End Get
            Set(ByVal value As DateTime)
                m_dt = value
                ' Set only while still 0, so later TimeStamp values leave it unchanged. A
                ' TimeStamp exactly at 1970-01-01 gives 0, and the next TimeStamp then overwrites
                ' it.
                If MillisecondsFromDavesPrime = 0 Then
                    ' Milliseconds since 1970-01-01 taken from m_dt with no time-zone conversion.
                    ' For example, 1970-01-01 00:00:01 gives 1000.
                    MillisecondsFromDavesPrime = CLng((m_dt - New DateTime(1970, 1, 1)).TotalMilliseconds())
                End If
            End Set
        End Property
        ''' <summary>
        ''' Filled by the TimeStamp setter only while it is still 0. If this field is set directly
        ''' to a nonzero value before TimeStamp is assigned, the setter leaves it unchanged.
        ''' </summary>
        Public MillisecondsFromDavesPrime As Long
        Public TagNo As String
        Public BatteryLevel As Integer
        Public RSSI As Integer
        Public iAntennaPort As Integer
        Public TagSequence As Integer
        Public Success As Boolean
        Public AntennaLocationType As ANTENNA_LOCATION_TYPES = ANTENNA_LOCATION_TYPES.NONE
        Public LocationID As Integer = 0
        ''' <summary>
        ''' Neither constructor sets this list, so it stays Nothing until it is assigned.
        ''' </summary>
        Public lAntennaModes As List(Of Integer)
        Public iReaderID As Integer
        Public bProcessAsTrend As Boolean
        Public bProcessOnlyKnownTags As Boolean
        Public bProcessActivitiesTwice As Boolean
        Public ReaderType As RFID_READER_TYPES
        Public dEvaluationResultEntry As Decimal
        Public dEvaluationResultExit As Decimal
        Public bReturnedSameDirection As Boolean = False
        Public sMessage As String = ""
        Public bSingleTagModeScan As Boolean = False
        Public sTagName As String = ""
        Public iReadCount As Integer = 1

        ''' <summary>
        ''' RFIDReaderID comes from iRFIDID, not from the tag, and FirstSeen and iReaderID stay
        ''' unset. iReadCount stays 1 unless the tag reports a positive count.
        ''' </summary>
        Public Sub New(t As clsRFIDTag, iRFIDID As Integer)
            TagNo = t.TagNo
            iAntennaPort = t.iAntennaPort
            ' Assigning through the property rather than m_dt also sets MillisecondsFromDavesPrime
            ' for this activity.
            TimeStamp = t.TimeStamp
            BatteryLevel = t.iTagBattery
            RSSI = t.iRSSI
            TagSequence = t.iTagSequence
            Success = t.Success
            RFIDReaderID = iRFIDID
            sMessage = t.Message
            If t.iCount > 0 Then iReadCount = t.iCount
        End Sub

        ''' <summary>
        ''' Leaves every field at its default, so MillisecondsFromDavesPrime stays 0 until TimeStamp
        ''' is first set.
        ''' </summary>
        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Pairs an error state value with a text reason.
    ''' </summary>
    Public Class cErrorState
        Public ErrorState As ERROR_STATES
        Public sReason As String
    End Class

    Public Class ExpectedDirectionIntervals
        Public dtStart As Date = Nothing
        Public tsLength As TimeSpan
        Public bEntry As Boolean

        ''' <summary>
        ''' Leaves dtStart at DateTime.MinValue and the length at zero.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Length is in minutes, so 90 gives 1 hour 30 minutes.
        ''' </summary>
        Public Sub New(Start As Date, Length As Integer, Entry As Boolean)
            dtStart = Start
            bEntry = Entry
            ' TimeSpan normalizes minutes past 59, and a negative Length gives a negative span.
            tsLength = New TimeSpan(0, Length, 0)
        End Sub
    End Class


End Module
