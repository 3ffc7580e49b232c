' Wraps a cRFIDManager as the tests use it. TagsScanned and TagScannedThroughDoor events are
' appended to lists, and alarm-level messages to Alarms, each under that list's own lock.
' ScannedTag and DoorTag read those lists under the same lock, so tests can poll while reader
' threads keep adding. The shared builders produce reader and antenna records, and WaitFor polls a
' condition. Dispose closes the manager's reader threads.
Imports System.Threading
Imports Ralvaria.Utilities

''' <summary>
''' A cRFIDManager started as the service starts it, with the events it raises collected, and the reader
''' and antenna records the service loads from its database.
''' </summary>
Public Class RFIDRun
    Implements IDisposable

    Public ReadOnly Manager As cRFIDManager
    Public ReadOnly Scanned As New List(Of RecentActivity)
    Public ReadOnly ThroughDoor As New List(Of RecentActivity)
    Public ReadOnly Alarms As New List(Of String)
    Public SavedMemory As Byte()

    Public Sub New(Optional filter As RFID_FILTER_MODE = RFID_FILTER_MODE.FIRST_SCAN, Optional db As cDb = Nothing)
        ' SaveMemory is passed as the manager's memory callback, and trend reads use a 500 ms
        ' interval.
        Manager = New cRFIDManager(db, 0, filter, AddressOf SaveMemory, 2500, iTrendIntervalMs:=500)
        AddHandler Manager.TagsScanned, Sub(l) Collect(Scanned, l)
        AddHandler Manager.TagScannedThroughDoor, Sub(l) Collect(ThroughDoor, l)
        AddHandler Manager.RFIDMessage, Sub(sMsg, lvl, sTag) If lvl = Logging.LOG_TYPE.ALARM Then Collect(Alarms, {sMsg})
        ' Handlers are attached before Start, so events from the first connections are collected
        ' too.
        Manager.Start()
    End Sub

    ''' <summary>
    ''' Locks the target list itself, the same lock ScannedTag and DoorTag take. Tests use it for
    ''' their own handler lists as well.
    ''' </summary>
    Public Shared Sub Collect(Of T)(l As List(Of T), items As IEnumerable(Of T))
        SyncLock l
            l.AddRange(items)
        End SyncLock
    End Sub

    Private Sub SaveMemory(iReaderID As Integer, baMemory() As Byte, iLastNumberOfActivities As Integer)
        ' Clone stores a separate array, so later writes to the reader's buffer do not change
        ' SavedMemory.
        SavedMemory = CType(baMemory.Clone(), Byte())
    End Sub

    Public Function Load(ParamArray readers() As RFIDReaderInfo) As List(Of cBaseRFIDClass)
        ' The returned list is what the manager reports as newly created; a reload that only
        ' updates or removes readers gives an empty list.
        Return Manager.UpdateOrCreateReaderThreadsFromDatabase(readers.ToList(), False)
    End Function

    Public Function Reader(iId As Integer) As cBaseRFIDClass
        Return Manager.GetRFIDReaderList()(iId)
    End Function

    Public Function ScannedTag(sTagNo As String) As List(Of RecentActivity)
        SyncLock Scanned
            ' ToList inside the lock returns a snapshot that callers can enumerate while events
            ' keep arriving.
            Return Scanned.Where(Function(r) r.TagNo = sTagNo).ToList()
        End SyncLock
    End Function

    Public Function DoorTag(sTagNo As String) As RecentActivity
        SyncLock ThroughDoor
            Return ThroughDoor.FirstOrDefault(Function(r) r.TagNo = sTagNo)
        End SyncLock
    End Function

    ''' <summary>
    ''' Polls every 100 ms until cond is true or iSeconds (default 25, so about 250 polls) have
    ''' passed. The condition is checked before the deadline, so it runs at least once.
    ''' </summary>
    Public Shared Function WaitFor(cond As Func(Of Boolean), Optional iSeconds As Integer = 25) As Boolean
        Dim dtEnd = DateTime.Now.AddSeconds(iSeconds)
        Do
            Try
                If cond() Then Return True
            Catch ex As InvalidOperationException
            End Try
            If DateTime.Now > dtEnd Then Return False
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>An antenna record: its door and mode (entry/exit), read as trend or as plain reads.</summary>
    Public Shared Function Antenna(iReader As Integer, iPort As Integer, iDoor As Integer, mode As RFID_ENTRY_MODE, type As RFID_READER_TYPES, Optional bTrend As Boolean = False) As RFIDAntennaInfo
        ' Every antenna is a door location with Power -1, and it gets exactly one mode.
        Dim a As New RFIDAntennaInfo With {.ReaderID = iReader, .AntennaPort = iPort, .LocationID = iDoor, .LocationType = ANTENNA_LOCATION_TYPES.DOOR,
                                           .bProcessAsTrend = bTrend, .ReaderType = type, .Power = -1}
        a.liModes.Add(mode)
        Return a
    End Function

    Public Shared Function ReaderInfo(iId As Integer, type As RFID_READER_TYPES, sIP As String, ParamArray antennas() As RFIDAntennaInfo) As RFIDReaderInfo
        ' FreedomMemory is 131072 bytes (upper bound 131071). The reader name is "Reader " plus
        ' the id, for example "Reader 75".
        Return New RFIDReaderInfo With {.iRFIDReaderID = iId, .iTypeId = type, .sIPAddress = sIP, .bEnabled = True, .sReaderName = "Reader " & iId,
                                        .lAntennaInfo = antennas.ToList(), .iTagCollectionInterval = 300, .iWaitToSendAlarmMS = 300,
                                        .iConnectionType = RFID_CONNECTION_MODE.TCPIP, .iBadgeAllocation = 100, .FreedomMemory = New Byte(131071) {},
                                        .iSecondsUntilUpdatePersonel = 3600, .iKeepAliveTimeout = 0}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Tests wrap the run in Using, so reader threads close even when an assert fails.
        Manager.CloseReaderThreads()
    End Sub
End Class
