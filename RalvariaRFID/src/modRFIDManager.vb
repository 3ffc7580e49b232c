' Turns raw tag reads from a set of RFID reader objects into reported scans and door passages.
' Reader events only queue each read, after adding its antenna's settings from a map that
' UpdateOrCreateReaderThreadsFromDatabase must build first. A background thread started by Start
' runs ProcessActivities once per interval. Plain reads are reported through TagsScanned, and
' trend reads are collected per tag and door. When a list times out or grows past a count, it is
' judged entry or exit and raised through TagScannedThroughDoor, unless a reader is disconnected.
' CloseReaderThreads or Dispose stops the thread.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Ralvaria.Models
Imports Ralvaria.RFID.modRFIDManager.cRFIDManager
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports Impinj.OctaneSdk
Imports System.Collections.Concurrent
Imports Ralvaria.RFID.modSharedRFIDEnums
Imports Ralvaria.RFID.modRFIDHelpers
Imports Ralvaria.RFID.modXPEXPTSharedRFID

Public Module modRFIDManager

    ''' <summary>
    ''' Three kinds of caller share this state. Reader event handlers write only to
    ''' m_RecentActivityQueue and the error state. The management thread is the only reader of the
    ''' queue and the only user of m_RecentActivityDictionary. Public methods change settings and
    ''' the reader dictionary. The concurrent collections and the two lock objects keep these paths
    ''' apart. The trend dictionary can be a plain Dictionary because only ProcessActivities touches
    ''' it.
    ''' </summary>
    Public Class cRFIDManager

        Private Const NumberOfSequenceNumbersToAlwaysKeep As Int32 = 5
        ''' <summary>
        ''' Live readers, keyed by the iRFIDReaderID from their database record. GetRFIDReaderList
        ''' returns this dictionary as it is, so callers see the same object that
        ''' UpdateOrCreateReaderThreadsFromDatabase, NotifyReadersRemoval and CloseReaderThreads
        ''' change. Being a ConcurrentDictionary, it can be changed while another thread enumerates
        ''' it.
        ''' </summary>
        Public lstreaders As New ConcurrentDictionary(Of Integer, cBaseRFIDClass)
        Private m_bDebugRFID As Boolean = False
        ''' <summary>
        ''' Maps a reader id and an antenna port to that antenna's LocationMode. HandleTagsProcessed
        ''' copies these settings onto each read it finds here and drops a read whose reader and
        ''' port have no entry. UpdateOrCreateReaderThreadsFromDatabase adds or overwrites entries,
        ''' and RemoveReaderAntennasFromHash removes them.
        ''' </summary>
        Private m_cdRFIDReaderIDAntennaID As New ConcurrentDictionary(Of RFIDIDAntennaID, LocationMode)

        ''' <summary>
        ''' Set by CloseReaderThreads and Dispose to make ManagementLoop leave. The loop checks it
        ''' before and after each pass, so a running pass plus one iSleep period can pass before it
        ''' is seen.
        ''' </summary>
        Private m_bAbortThread As Boolean = False
        ''' <summary>
        ''' Set by ManagementLoop as it exits, and polled by the shutdown methods with a ten-second
        ''' limit. It stays False if Start was never called.
        ''' </summary>
        Private m_bThreadDone As Boolean = False
        Private ManagementThread As Thread

        ''' <summary>
        ''' Connection state, written by ReaderConnectionChanged and read by ProcessActivities. Both
        ''' do so under m_oErrState, so ErrorState and its sReason text are always read as a
        ''' matching pair.
        ''' </summary>
        Private m_ErrState As cErrorState = New cErrorState
        Private m_oErrState As Object = New Object

        ''' <summary>
        ''' Hand-off between the reader event handlers and the management thread.
        ''' HandleTagsProcessed enqueues, and ProcessActivities is the only consumer, draining the
        ''' queue on each pass.
        ''' </summary>
        Private m_RecentActivityQueue As New ConcurrentQueue(Of RecentActivity)
        ''' <summary>
        ''' Lock object for m_tSpan. ManagementLoop holds it for a whole pass, so UpdateSettings
        ''' waits for a running pass to finish before it changes the interval.
        ''' </summary>
        Private m_tSpanObject As Object = Nothing
        ''' <summary>
        ''' Minimum time between passes of ProcessActivities, measured from the end of the previous
        ''' pass.
        ''' </summary>
        Private m_tSpan As New TimeSpan
        ''' <summary>
        ''' Seconds ManagementLoop sleeps between checks. The effective pass interval is therefore
        ''' m_tSpan rounded up to the next multiple of this, plus the pass time. With the default
        ''' 5-second span, passes run about every 6 seconds.
        ''' </summary>
        Dim iSleep As Integer = 2 ' 2 seconds

        ''' <summary>
        ''' Decides how ProcessActivities reduces several non-trend reads of one tag on one reader
        ''' to a single read. For PROTRAC trend evaluation, it also decides which read stands for
        ''' each side. Only FIRST_SCAN and LAST_SCAN give that trend path a start sequence.
        ''' </summary>
        Private m_FilterMode As RFID_FILTER_MODE

        ''' <summary>
        ''' Time the last pass ended. It starts at DateTime.MinValue, so the first check in
        ''' ManagementLoop always runs a pass.
        ''' </summary>
        Private m_dLastUpdatePersonel As DateTime


        ''' <summary>
        ''' Trend-mode reads waiting to be judged, one list per TagDoor. A list grows across passes
        ''' until one of three things happens: its newest read is older than
        ''' m_iTrendIntervalTimeoutMS, an early evaluation past the minimum count returns a read, or
        ''' it gets too long and is cut back to ten reads.
        ''' </summary>
        Private m_RecentActivityDictionary As New Dictionary(Of TagDoor, List(Of RecentActivity))

        ''' <summary>
        ''' A judged side is accepted only if its share of the two smoothed totals, as a percentage,
        ''' is strictly above this. The test runs only when bRequiresMinThreshold is True. At 100
        ''' nothing passes, since a share is at most 100 percent.
        ''' </summary>
        Private m_iTrendProcessPercentageThreshold As Integer = 100
        ''' <summary>
        ''' A list holding more reads than this is judged in the pass that sees it, before its
        ''' timeout.
        ''' </summary>
        Private m_iTrendProcessThresholdMinScans As Integer = 1000
        ' maybe Trend Timeout can be synonymous with "window of time scans capture" and "time between arriving at Reader 1 and Reader 2"
        Private m_iTrendIntervalTimeoutMS As Integer = 3000
        ''' <summary>
        ''' Width in milliseconds of one time bucket in EvaluateTrendAndProcess. For PROTRAC lists,
        ''' 255 times this sets how far back from the newest read reads are used: 1860 ms gives
        ''' 474.3 seconds.
        ''' </summary>
        Private m_iTrendIntervalMS As Integer = 1860
        ''' <summary>
        ''' Weight c given to the newest value in the exponential smoothing s = c·v + (1 − c)·s,
        ''' used by EvaluateTrendAndProcess and ProcessBySmooth. Higher values follow recent reads
        ''' more closely.
        ''' </summary>
        Private m_dTrendCoefficient As Decimal = 0.75
        ''' <summary>
        ''' When True, a trend result needs reads from both an entry-mode and an exit-mode antenna,
        ''' and one-sided lists give Nothing. When False, a one-sided list can return the read of
        ''' the side that was seen.
        ''' </summary>
        Private m_bRequireScanFromBothSides As Boolean = True
        Private m_bEnableTrendDebug As Boolean = False
        ''' <summary>
        ''' How many slots ahead the sequence-slot evaluators look to fill an empty slot (value 0)
        ''' from the next non-empty one.
        ''' </summary>
        Private m_iNumberOfNullValuesToAverage As Integer = 2
        'Protrac settings
        Private m_iNumberOfTrailingNullValuesTrim As Integer = 1
        ''' <summary>
        ''' Reads below this RSSI are left out of the PROTRAC slot arrays. The floor applies only
        ''' when the value is positive, so the default -1 turns it off.
        ''' </summary>
        Private m_iMinRssi As Integer = -1
        ''' <summary>
        ''' Selects the evaluator that EvaluateProtractTrendAndProcess dispatches to. NONE is
        ''' handled the same as CENTER_OF_MASS.
        ''' </summary>
        Private m_TrendEvaluationMethod As TREND_EVALUATION_METHOD = TREND_EVALUATION_METHOD.CENTER_OF_MASS
        ''' <summary>
        ''' When both this and m_iOutsideScansToAverage are positive, centers of mass closer
        ''' together than this are checked for a tag that left on the side it came in. A value of -1
        ''' turns the check off.
        ''' </summary>
        Private m_dMinimumDifferenceToAverageOutsideScans As Decimal = -1
        ''' <summary>
        ''' Number of slots averaged at each end of the range during that same-side check.
        ''' </summary>
        Private m_iOutsideScansToAverage As Int32 = -1
        Private m_db As cDb = Nothing
        Private m_iTicks As Long = 0 ' 20230413 debugging for a protrac gate issue.

        Public Property EnableTrendDebug As Boolean
            Get
                Return m_bEnableTrendDebug
            End Get
            Set(value As Boolean)
                m_bEnableTrendDebug = value
            End Set
        End Property

        ''' <summary>
        ''' Raised on the management thread with one pass's reduced non-trend reads and
        ''' single-tag-mode reads. Handlers run synchronously inside the m_tSpanObject lock.
        ''' </summary>
        Public Event TagsScanned(lRa As List(Of RecentActivity))
        ''' <summary>
        ''' Raised on the management thread once per pass while at least one reader exists. It is
        ''' also raised once whenever a cFreedomRFIDThread is created.
        ''' </summary>
        Public Event SetPersonelToMatch()
        ''' <summary>
        ''' Raised with the reads chosen by trend evaluation, one per judged tag and door. It is not
        ''' raised while the stored state is READER_DISCONNECTED.
        ''' </summary>
        Public Event TagScannedThroughDoor(lra As List(Of RecentActivity))
        ''' <summary>
        ''' Carries the manager's log messages. sTag holds the tag number when a message concerns
        ''' one tag.
        ''' </summary>
        Public Event RFIDMessage(sMsg As String, lvl As Logging.LOG_TYPE, sTag As String)
        Public Sub RaiseRFIDMessage(sMsg As String, lvl As Logging.LOG_TYPE, Optional sTag As String = "")
            RaiseEvent RFIDMessage(sMsg, lvl, sTag)
        End Sub


        ''' <summary>
        ''' Keeps the trend defaults from the field initializers and uses a 5-second pass interval.
        ''' The thread is created but not started, so Start must follow.
        ''' </summary>
        Public Sub New(filterMode As RFID_FILTER_MODE, smeCallBack As SaveMemoryEvent, db As cDb)
            m_db = db
            m_FilterMode = filterMode
            SaveMemoryEventCallback = smeCallBack

            m_tSpan = New TimeSpan(0, 0, 5)
            m_tSpanObject = New Object
            ManagementThread = New Thread(AddressOf ManagementLoop)
            ManagementThread.IsBackground = True
        End Sub
        ''' <summary>
        ''' Constructor for RFID Manager class
        ''' </summary>
        ''' <param name="iSecondsBetweenProcess">Seconds between connections being checked for disconnect and the tag activity list being evaluated for an entry</param>
        Public Sub New(db As cDb, iSecondsBetweenProcess As Integer, FilterMode As RFID_FILTER_MODE, smeCallBack As SaveMemoryEvent, iTrendTimeoutMS As Integer, Optional iPercentageThreshold As Integer = 100, Optional iProcessThresholdMinScans As Integer = 1000, Optional iNullValuesToAverage As Integer = 2, Optional dSmoothingCoefficient As Double = 0.80, Optional iTrendIntervalMs As Integer = 1860, Optional bTrendRequireScanFromBothSides As Boolean = False, Optional iTrailingNullValuesTrim As Integer = 1, Optional iTrendEvaluationMethod As Integer = 0, Optional bRFIDDebug As Boolean = False)
            ' Values out of range are replaced rather than rejected. A timeout below 1 becomes
            ' 3000 ms. A percentage below 1 becomes 0, so any nonzero share passes. A minimum
            ' count below 1 becomes 1000, and a negative interval becomes 5 seconds. m_iMinRssi
            ' and the same-side check are not set here, so they stay off until UpdateSettings.
            m_db = db
            m_FilterMode = FilterMode
            SaveMemoryEventCallback = smeCallBack
            If iTrendTimeoutMS < 1 Then iTrendTimeoutMS = 3000
            If iPercentageThreshold < 1 Then iPercentageThreshold = 0
            If iProcessThresholdMinScans < 1 Then iProcessThresholdMinScans = 1000
            m_iTrendProcessThresholdMinScans = iProcessThresholdMinScans
            m_iTrendProcessPercentageThreshold = iPercentageThreshold
            m_iTrendIntervalTimeoutMS = iTrendTimeoutMS
            m_iTrendIntervalMS = iTrendIntervalMs
            m_dTrendCoefficient = dSmoothingCoefficient
            m_bRequireScanFromBothSides = bTrendRequireScanFromBothSides
            m_iNumberOfNullValuesToAverage = iNullValuesToAverage
            m_iNumberOfTrailingNullValuesTrim = iTrailingNullValuesTrim
            ' The integer is converted implicitly to TREND_EVALUATION_METHOD. A value with no
            ' matching member falls through every case of the dispatch in
            ' EvaluateProtractTrendAndProcess and gives no result.
            m_TrendEvaluationMethod = iTrendEvaluationMethod
            m_bEnableTrendDebug = bRFIDDebug
            If iSecondsBetweenProcess < 0 Then iSecondsBetweenProcess = 5
            ' Zero is allowed. It makes every ManagementLoop check run a pass, which means one
            ' pass every iSleep seconds.
            m_tSpan = New TimeSpan(0, 0, iSecondsBetweenProcess)
            m_tSpanObject = New Object
            ManagementThread = New Thread(AddressOf ManagementLoop)
            ManagementThread.Name = "RFID Management Thread"
            ManagementThread.IsBackground = True

        End Sub
        ''' <summary>
        ''' Minimal constructor: FIRST_SCAN filtering, a 5-second interval and the field-default
        ''' trend settings. It does not set SaveMemoryEventCallback, which new cFreedomRFIDThread
        ''' readers receive.
        ''' </summary>
        Public Sub New(db As cDb)
            m_db = db
            m_FilterMode = RFID_FILTER_MODE.FIRST_SCAN
            m_tSpan = New TimeSpan(0, 0, 5)
            m_tSpanObject = New Object
            ManagementThread = New Thread(AddressOf ManagementLoop)
            ManagementThread.IsBackground = True
        End Sub
        ''' <summary>
        ''' Constructor for RFID Manager class
        ''' </summary>
        ''' <param name="iSecondsBetweenProcess">Seconds between connections being checked for disconnect and the tag activity list being evaluated for an entry</param>
        Public Sub New(iSecondsBetweenProcess As Integer, db As cDb)
            ' Same as the minimal constructor, but with the pass interval given. A negative value
            ' becomes 5 seconds.
            m_db = db
            m_FilterMode = RFID_FILTER_MODE.FIRST_SCAN
            If iSecondsBetweenProcess < 0 Then iSecondsBetweenProcess = 5
            m_tSpan = New TimeSpan(0, 0, iSecondsBetweenProcess)
            m_tSpanObject = New Object
            ManagementThread = New Thread(AddressOf ManagementLoop)
            ManagementThread.IsBackground = True
        End Sub
        ''' <summary>
        ''' Same as the previous constructor, but with the filter mode given as well.
        ''' </summary>
        Public Sub New(iSecondsBetweenProcess As Integer, filtermode As RFID_FILTER_MODE, db As cDb)
            m_db = db
            m_FilterMode = filtermode
            If iSecondsBetweenProcess < 0 Then iSecondsBetweenProcess = 5
            m_tSpan = New TimeSpan(0, 0, iSecondsBetweenProcess)
            m_tSpanObject = New Object
            ManagementThread = New Thread(AddressOf ManagementLoop)
            ManagementThread.IsBackground = True
        End Sub


        ''' <summary>
        ''' No constructor starts the thread, so this call is needed before any read is processed. A
        ''' Thread can be started only once, so a second call throws.
        ''' </summary>
        Public Sub Start()
            ManagementThread.Start()
        End Sub


        ''' <summary>
        ''' Replaces the pass interval and all trend settings at run time. Only m_tSpan is changed
        ''' under the lock; the remaining fields are written outside it. Apart from a negative
        ''' iSeconds becoming 5, nothing is range-checked here. An interval below 1 ms is corrected
        ''' to 1000 only when EvaluateTrendAndProcess next runs. The default iIntervalMS here is
        ''' 1000, while the field default is 1860.
        ''' </summary>
        Public Sub UpdateSettings(iSeconds As Integer, iTrendIntervalTimeoutMS As Integer, iTrendProcessPercentageThreshold As Integer, iTrendProcessThresholdMinScans As Integer, Optional bRequireBothSidesToScan As Boolean = True, Optional iIntervalMS As Integer = 1000, Optional dSmoothingCoefficient As Decimal = 0.8, Optional bDebugRFID As Boolean = False, Optional iNumberOfNullValuesToAverage As Integer = 2, Optional iNumTrailingNullValuesTrim As Integer = 1, Optional iMinRssi As Integer = -1, Optional iTrendEvaluationMethod As Integer = 0, Optional dSameSideEntryCheckUnder As Decimal = -1D, Optional iOutsideScansToAverage As Int32 = -1)

            SyncLock m_tSpanObject
                m_tSpan = Nothing
                If iSeconds < 0 Then iSeconds = 5
                m_tSpan = New TimeSpan(0, 0, iSeconds)
            End SyncLock
            '-- timeout of 3 seconds will be used to time out an episode that was not an activity.
            m_iTrendIntervalTimeoutMS = iTrendIntervalTimeoutMS
            m_iTrendProcessPercentageThreshold = iTrendProcessPercentageThreshold
            m_iTrendProcessThresholdMinScans = iTrendProcessThresholdMinScans
            m_bRequireScanFromBothSides = bRequireBothSidesToScan
            m_iTrendIntervalMS = iIntervalMS
            m_dTrendCoefficient = dSmoothingCoefficient
            m_bEnableTrendDebug = bDebugRFID
            m_iNumberOfNullValuesToAverage = iNumberOfNullValuesToAverage
            m_iNumberOfTrailingNullValuesTrim = iNumTrailingNullValuesTrim
            m_iMinRssi = iMinRssi
            m_TrendEvaluationMethod = iTrendEvaluationMethod
            m_dMinimumDifferenceToAverageOutsideScans = dSameSideEntryCheckUnder
            m_iOutsideScansToAverage = iOutsideScansToAverage
        End Sub

        ''' <summary>
        ''' Body of the management thread. Every iSleep seconds it checks whether m_tSpan has passed
        ''' since the last pass ended. If so, it runs ProcessActivities and raises
        ''' SetPersonelToMatch. An exception is logged as an alarm and the loop carries on after the
        ''' same sleep, so one failed pass does not stop processing.
        ''' </summary>
        Private Sub ManagementLoop()

            Dim bUpdatePersonel As Boolean = True
            Do
                If m_bAbortThread Then Exit Do
                Try
                    If m_bAbortThread Then Exit Do

                    m_iTicks = DateTime.Now.Ticks

                    ' The whole pass runs inside this lock. UpdateSettings therefore cannot change
                    ' the interval mid-pass, and event handlers raised from ProcessActivities also
                    ' run inside the lock.
                    SyncLock m_tSpanObject

                        ' Example: with a 5-second span and a pass ending at t = 0 s, the checks
                        ' near 2 s and 4 s find too little time has passed. The check near 6 s
                        ' runs the next pass.
                        If m_tSpan <= (DateTime.Now - m_dLastUpdatePersonel) Then

                            ProcessActivities()

                            ' Stamped after the pass, so the interval runs from the end of one
                            ' pass to the start of the next. A slow pass therefore does not lead
                            ' straight into another.
                            If bUpdatePersonel Then m_dLastUpdatePersonel = DateTime.Now

                            If lstreaders.Count > 0 Then
                                RaiseEvent SetPersonelToMatch()
                            End If

                        End If

                    End SyncLock

                    If m_bAbortThread Then Exit Do
                    Thread.Sleep(iSleep * 1000)
                Catch ex As Exception
                    RaiseRFIDMessage("RFID Manager: " & GetExceptionText(ex), LOG_TYPE.ALARM)
                    Thread.Sleep(iSleep * 1000)
                End Try
            Loop

            m_bThreadDone = True
        End Sub

        ''' <summary>
        ''' One pass over the reads queued since the last pass. It drains the queue into three
        ''' groups and reports single-tag reads and reduced plain reads at once through TagsScanned.
        ''' Trend reads are added to m_RecentActivityDictionary, and lists that have timed out or
        ''' passed the minimum count are judged. The judged reads are raised through
        ''' TagScannedThroughDoor. The trims and removals it collected are applied at the end,
        ''' because they change the dictionary the judging loop enumerates.
        ''' </summary>
        Private Sub ProcessActivities()

            ' Non-trend reads grouped by reader and tag, keyed as iReaderID & "&" & TagNo, for
            ' example "3&ABC". A Hashtable returns Nothing for a missing key, which the first read
            ' of a group relies on.
            Dim msTagActivityDictionary As New Hashtable()
            Dim lraTrendActivities As New List(Of RecentActivity)
            Dim sErr As String = ""
            Dim lrasEnterExit As New List(Of RecentActivity)

            Dim dNow As DateTime

            'bring activities from different readers that have the same tag number to the same place. 
            While (m_RecentActivityQueue.Count > 0)

                Dim dAct As RecentActivity = Nothing
                ' This thread is the queue's only consumer, so once Count > 0 the dequeue
                ' succeeds. If it ever threw, ManagementLoop would catch it, and the reads already
                ' taken out in this pass would be lost with the local lists.
                If Not m_RecentActivityQueue.TryDequeue(dAct) Then
                    Throw New Exception("Could Not Dequeue RecentActivity")
                End If

                ' Single-tag-mode reads skip grouping, filtering and trend handling and are
                ' reported as they are.
                If dAct.bSingleTagModeScan Then
                    lrasEnterExit.Add(dAct)
                Else

                    ' Reads from antennas not set to process as trend are grouped here for
                    ' filtering. Trend reads go to the per-door lists instead.
                    If Not (dAct.bProcessAsTrend) Then

                        'Then bring Tag activities with the same tag number and reader together. 
                        'They may need to process again. 
                        Dim clstra As List(Of RecentActivity) = msTagActivityDictionary.Item(dAct.iReaderID & "&" & dAct.TagNo)
                        If (clstra Is Nothing) Then clstra = New List(Of RecentActivity)
                        clstra.Add(dAct)
                        msTagActivityDictionary.Item(dAct.iReaderID & "&" & dAct.TagNo) = clstra
                    Else

                        lraTrendActivities.Add(dAct)

                    End If

                End If

            End While

            ' One timestamp for the whole pass, taken after draining, so every list is aged
            ' against the same moment.
            dNow = DateTime.Now()


            If msTagActivityDictionary.Count > 0 Then
                Dim tagenum As IDictionaryEnumerator = msTagActivityDictionary.GetEnumerator()

                'process activity list needs to be a sorted list since the attributes of the process activities differ by rfid mode.
                While tagenum.MoveNext
                    Dim ldra As DictionaryEntry = tagenum.Current
                    Dim lclRa As List(Of modXPEXPTSharedRFID.RecentActivity) = ldra.Value
                    Dim raActivity As RecentActivity = Nothing
                    ' Reduces each group to one read, which is reported only if its TagNo is not
                    ' empty. NONE instead reports every read of the group, whatever its TagNo.
                    Select Case (m_FilterMode)
                        ' FIRST_SCAN keeps the read with the smallest millisecond value. The value
                        ' -1 marks that nothing is chosen yet, so the first read always wins the
                        ' first comparison. On ties the earlier read in the list is kept.
                        Case RFID_FILTER_MODE.FIRST_SCAN
                            Dim lFirst As Long = -1
                            For Each RA As RecentActivity In lclRa
                                If RA.MillisecondsFromDavesPrime < lFirst Or lFirst = -1 Then
                                    raActivity = RA
                                    lFirst = RA.MillisecondsFromDavesPrime
                                End If
                            Next
                        ' LAST_SCAN keeps the read with the largest millisecond value, and the
                        ' earlier read on ties. A read whose value is -1 or below is never chosen.
                        Case RFID_FILTER_MODE.LAST_SCAN
                            Dim lLast As Long = -1
                            For Each RA As RecentActivity In lclRa
                                If RA.MillisecondsFromDavesPrime > lLast Then
                                    raActivity = RA
                                    lLast = RA.MillisecondsFromDavesPrime
                                End If
                            Next
                        ' HIGHEST_RSSI keeps the strongest read, and the earlier one on ties.
                        ' Because the starting value is -1, a group whose RSSI values are all -1
                        ' or below chooses nothing and reports nothing.
                        Case RFID_FILTER_MODE.HIGHEST_RSSI
                            Dim iHighestRSSI = -1
                            For Each RA In lclRa
                                If RA.RSSI > iHighestRSSI Then
                                    raActivity = RA
                                    iHighestRSSI = RA.RSSI
                                End If
                            Next
                        Case RFID_FILTER_MODE.NONE
                            For Each RA In lclRa
                                lrasEnterExit.Add(RA)
                            Next
                    End Select

                    ' A chosen read with an empty TagNo is dropped. Under NONE, raActivity stays
                    ' Nothing, so NONE groups are reported only through the loop above.
                    If (Not raActivity Is Nothing) AndAlso (raActivity.TagNo <> "") Then
                        If (m_FilterMode <> RFID_FILTER_MODE.NONE) Then
                            lrasEnterExit.Add(raActivity)
                        End If
                    End If
                End While
            End If

            If lrasEnterExit.Count > 0 Then

                ' Handlers run synchronously here, on the management thread and inside the pass
                ' lock, before trend processing continues.
                RaiseEvent TagsScanned(lrasEnterExit)

            End If

            'add the new ones to the dictionary.
            If lraTrendActivities.Count > 0 Then
                ' Trend reads join the per-door lists, which persist between passes.
                For Each lraAct As RecentActivity In lraTrendActivities
                    ' TagDoor keys by TagNo and LocationID. Reads of one tag from the entry and
                    ' exit antennas of the same location therefore share a list, and that pairing
                    ' is what the trend evaluators compare.
                    Dim tdKey As New TagDoor(lraAct)
                    If (m_RecentActivityDictionary.ContainsKey(tdKey)) Then
                        Dim RaList As List(Of RecentActivity) = m_RecentActivityDictionary(tdKey)
                        RaList.Add(lraAct)
                        m_RecentActivityDictionary(tdKey) = RaList
                    Else
                        Dim raList As New List(Of RecentActivity)
                        raList.Add(lraAct)
                        m_RecentActivityDictionary(tdKey) = raList
                    End If
                Next
            End If
            ' Work lists for this pass: timed-out lists, early-judged lists, keys to delete and
            ' cut-back lists. They are applied only after the enumeration of the trend dictionary
            ' below.
            Dim lsRas As New List(Of List(Of RecentActivity))
            Dim lsRasWithMins As New List(Of List(Of RecentActivity))
            Dim ltdRemove As New List(Of TagDoor)

            Dim lkvpTagDoorsToUpdate As New List(Of KeyValuePair(Of TagDoor, List(Of RecentActivity)))
            'evaluate the dictionary items for trend processing
            For Each kvp As KeyValuePair(Of TagDoor, List(Of RecentActivity)) In m_RecentActivityDictionary

                Dim lds As List(Of RecentActivity) = kvp.Value
                If lds IsNot Nothing AndAlso lds.Count > 0 Then

                    ' establish some default values for the maximum number of activities allowed for each tag
                    ' -- at some point this will be configurable and probably via tag type, but for now we will
                    ' -- default to: Protrac -> Low Activity
                    ' -- default to: All others -> High Activity

                    Dim iThreshArrayCount As Int32 = 20000
                    ' Length cap before a list is cut back: 200 for PROTRAC readers and 20000 for
                    ' the others. The reader type of the list's first read decides for the whole
                    ' list.
                    If (lds(0).ReaderType = RFID_READER_TYPES.PROTRAC) Then iThreshArrayCount = 200

                    ' A list over the cap is not judged in this pass. It keeps only its ten newest
                    ' reads, and the cut list is written back after the loop. Example: 250 PROTRAC
                    ' reads become 10, and the next pass starts from those.
                    If lds.Count > iThreshArrayCount Then ' trim high number of scans

                        ' Sorting newest first means removing from index 10 onward keeps the ten
                        ' newest reads.
                        lds = (From t In lds Order By t.TimeStamp Descending).ToList
                        lds.RemoveRange(10, lds.Count - 10) ' trims completely down to 10 readings (keeps things fresh)
                        lkvpTagDoorsToUpdate.Add(New KeyValuePair(Of TagDoor, List(Of RecentActivity))(kvp.Key, lds))
                        RaiseRFIDMessage("Removed tag-" & kvp.Key.Tag & ", door-" & kvp.Key.Door & " from trend list. Number of scans exceeded.  Is there a tag stuck under an antenna? " & iThreshArrayCount, LOG_TYPE.DEBUG, lds(0).TagNo)
                    Else

                        ' The newest read gives the list's age. The list holds at least one read
                        ' here.
                        Dim rFirst As RecentActivity = (From t In lds Order By t.TimeStamp Descending).FirstOrDefault

                        'Add to RecentActivity to the to evaluate list if it's timed out
                        Dim dTimeSpan As New TimeSpan
                        dTimeSpan = dNow - rFirst.TimeStamp

                        ' Example: with the 3000 ms timeout and a newest read 4.2 s before dNow,
                        ' the list is judged now and removed whatever the outcome. A younger list
                        ' is judged early only if it holds more reads than
                        ' m_iTrendProcessThresholdMinScans. It then stays unless a read is
                        ' returned.
                        If dTimeSpan.TotalMilliseconds > m_iTrendIntervalTimeoutMS Then
                            lsRas.Add(lds)
                            ltdRemove.Add(kvp.Key)
                        ElseIf lds.Count > m_iTrendProcessThresholdMinScans Then
                            lsRasWithMins.Add(lds)
                        End If

                    End If
                End If
            Next

            'now do a smoothing average to get the real sequence
            Dim lsTag As New List(Of RecentActivity)

            ' Early judging of lists that are still receiving reads. A returned read removes its
            ' list, so the same passage is not reported again on timeout. Nothing leaves the list
            ' to keep growing and be judged again.
            For Each ls As List(Of RecentActivity) In lsRasWithMins
                Dim ra As RecentActivity = ls.Item(0)
                Dim raUsed As RecentActivity = Nothing

                If (ra.ReaderType = RFID_READER_TYPES.PROTRAC) Then
                    ' Of the calls in this class, only this one passes True for
                    ' bRequiresMinThreshold. The percentage test can therefore apply only to
                    ' PROTRAC lists judged early, and only where ProcessBySmooth makes the choice.
                    raUsed = EvaluateProtractTrendAndProcess(ls, sErr, True, False)
                Else
                    ' Passed False, so ProcessActivities never holds non-PROTRAC lists to the
                    ' percentage threshold.
                    raUsed = EvaluateTrendAndProcess(ls, sErr, False)
                End If

                If Not raUsed Is Nothing Then
                    lsTag.Add(raUsed)
                    Dim tdTag As New TagDoor(raUsed)
                    ' TagDoor implements value equality on tag and door, so Contains finds the key
                    ' even though tdTag is a new object.
                    If (Not ltdRemove.Contains(tdTag)) Then
                        ltdRemove.Add(New TagDoor(raUsed))
                    End If
                End If
            Next

            ' Timed-out lists are already marked for removal. A result is reported if there is one
            ' and dropped otherwise.
            For Each ls As List(Of RecentActivity) In lsRas
                Dim ra As RecentActivity = ls.Item(0)
                Dim raUsed As RecentActivity = Nothing
                If (ra.ReaderType = RFID_READER_TYPES.PROTRAC) Then
                    raUsed = EvaluateProtractTrendAndProcess(ls, sErr, False, False)
                Else
                    raUsed = EvaluateTrendAndProcess(ls, sErr, False)
                End If
                If Not raUsed Is Nothing Then
                    lsTag.Add(raUsed)
                End If
            Next

            If lsTag.Count > 0 Then
                ' bCommsDown is True unless the stored state is READER_DISCONNECTED. In that case
                ' sErr takes the stored sReason text.
                Dim bCommsDown As Boolean = True
                SyncLock m_oErrState
                    If (m_ErrState.ErrorState = ERROR_STATES.READER_DISCONNECTED) Then
                        bCommsDown = False
                        sErr = m_ErrState.sReason
                    End If
                End SyncLock
                ' While a reader is disconnected, the judged reads are not raised. One alarm
                ' carries the disconnect text and the first tag's number. The lists are still
                ' removed below, so those passages are not reported later.
                If (Not bCommsDown) Then
                    RaiseRFIDMessage(sErr, LOG_TYPE.ALARM, lsTag.Item(0).TagNo)
                Else
                    RaiseEvent TagScannedThroughDoor(lsTag)
                End If

            End If


            ' Writes the cut-back lists into the dictionary after the judging loop has finished,
            ' so the dictionary is not changed while that loop enumerates it.
            For Each kvp As KeyValuePair(Of TagDoor, List(Of RecentActivity)) In lkvpTagDoorsToUpdate
                Dim lds As List(Of RecentActivity) = kvp.Value
                Dim tdKey As TagDoor = kvp.Key
                Dim bUpdated As Boolean = False
                Try
                    ' here the dictionary is updated with the TrimList.
                    m_RecentActivityDictionary(tdKey) = lds
                    bUpdated = True
                Catch ex As Exception
                    If Not bUpdated Then RaiseRFIDMessage("Failed to Update tag from ""Trend"" list. " & vbCrLf &
                                                      "Tag- " & tdKey.Tag & vbCrLf &
                                                      "Door Id- " & tdKey.Door, LOG_TYPE.ALARM)
                End Try
            Next

            ' Removes judged and timed-out lists. A failed Remove is reported as an alarm, and
            ' exceptions are swallowed so one key cannot stop the rest.
            For Each tdTag As TagDoor In ltdRemove
                Try
                    If Not (m_RecentActivityDictionary.Remove(tdTag)) Then
                        RaiseRFIDMessage("Failed to remove tag from ""Trend"" list. " & vbCrLf &
                                         "Tag- " & tdTag.Tag & vbCrLf &
                                         "Door Id- " & tdTag.Door, LOG_TYPE.ALARM)
                    End If
                Catch ex As Exception

                End Try
            Next

        End Sub
        ''' <summary>
        ''' Judges one list of reads of the same tag at the same location, for readers other than
        ''' PROTRAC. It splits the time from oldest to newest read into buckets of
        ''' m_iTrendIntervalMS. It fills an entry series and an exit series, smooths each one with
        ''' zero-gap handling, and returns the last read of the side with the larger smoothed total.
        ''' A single read is returned as is, and an empty list gives Nothing. sErr is not touched.
        ''' </summary>
        Public Function EvaluateTrendAndProcess(lra As List(Of RecentActivity), ByRef sErr As String, ByRef bRequiresMinThreshold As Boolean) As RecentActivity

            Dim raLastEntry As RecentActivity = Nothing
            Dim raLastExit As RecentActivity = Nothing

            Dim raToUse As RecentActivity = Nothing
            If lra.Count > 1 Then

                ' Ordering newest first and taking the last item gives the oldest read; the first
                ' item is the newest.
                Dim raFirstScan As RecentActivity = (From t In lra Order By t.TimeStamp Descending).LastOrDefault
                Dim raLastScan As RecentActivity = (From t In lra Order By t.TimeStamp Descending).FirstOrDefault
                Dim dFirstTimeStamp As DateTime = raFirstScan.TimeStamp
                Dim dLastTimeStamp As DateTime = raLastScan.TimeStamp
                Dim listiExitValues As New List(Of Int32)
                Dim listiEntryValues As New List(Of Int32)
                Dim tsFromFirst As TimeSpan = dLastTimeStamp - dFirstTimeStamp
                ' Guards the divisor and keeps the correction, so a setting below 1 stays at 1000
                ' for later calls.
                If m_iTrendIntervalMS < 1 Then m_iTrendIntervalMS = 1000
                ' A list whose reads all share one timestamp gets a 1 ms span, so it has one
                ' bucket instead of none.
                If tsFromFirst.TotalMilliseconds < 1 Then tsFromFirst = New TimeSpan(0, 0, 0, 0, 1)
                ' Example: a 4000 ms span with 1860 ms buckets gives 2.15, rounded up to 3 buckets
                ' covering 0–1859, 1860–3719 and 3720–5579 ms.
                Dim dblIntervalCount As Decimal = tsFromFirst.TotalMilliseconds / m_iTrendIntervalMS

                For i As Integer = 1 To Math.Ceiling(dblIntervalCount)
                    listiExitValues.Add(0)
                    listiEntryValues.Add(0)
                Next

                'go through the lra list and bucket them into buckets of m_iTrendIntervalMS milliseconds each, the upper edge is exclusive
                For Each ra As RecentActivity In lra
                    Dim tsSpanToRa As TimeSpan = ra.TimeStamp - dFirstTimeStamp
                    Dim iInterval As Int32 = tsSpanToRa.TotalMilliseconds
                    Dim iBucketIndex As Int32 = 0

                    ' Only the newest read can reach the end of the span. When the span is an
                    ' exact multiple of the interval, that read would index one past the last
                    ' bucket, so it is pulled back to span − 1 ms. Example: a 3720 ms span gives 2
                    ' buckets; the newest offset 3720 becomes 3719, which falls in bucket 1.
                    If (iInterval >= (m_iTrendIntervalMS * dblIntervalCount)) Then
                        iInterval = Math.Floor((m_iTrendIntervalMS * dblIntervalCount) - 1)
                    End If

                    iBucketIndex = Math.Floor(iInterval / m_iTrendIntervalMS)

                    ' For ALIEN and IMPINJ readers, a bucket counts reads per side, so a side's
                    ' weight is how often the tag was seen. A read whose modes include neither
                    ' entry nor exit is ignored, and one with both counts as entry.
                    If (raFirstScan.ReaderType = RFID_READER_TYPES.ALIEN) Or (raFirstScan.ReaderType = RFID_READER_TYPES.IMPINJ) Then
                        If (ra.lAntennaModes.Contains(RFID_ENTRY_MODE.MODE_ENTRY)) Then
                            listiEntryValues(iBucketIndex) += 1
                            raLastEntry = ra
                        ElseIf (ra.lAntennaModes.Contains(RFID_ENTRY_MODE.MODE_EXIT)) Then
                            listiExitValues(iBucketIndex) += 1
                            raLastExit = ra
                        End If
                    Else
                        ' Other reader types store the RSSI of the last read falling in the
                        ' bucket, not a count or a maximum.
                        If (ra.lAntennaModes.Contains(RFID_ENTRY_MODE.MODE_ENTRY)) Then
                            Dim iPreviousVal As Int32 = listiEntryValues(iBucketIndex)
                            listiEntryValues(iBucketIndex) = ra.RSSI
                            raLastEntry = ra
                        ElseIf (ra.lAntennaModes.Contains(RFID_ENTRY_MODE.MODE_EXIT)) Then
                            Dim iPreviousVal As Int32 = listiEntryValues(iBucketIndex)
                            listiExitValues(iBucketIndex) = ra.RSSI
                            raLastExit = ra
                        End If
                    End If
                Next

                'take the entrylist and exitlist and go through them, averaging the zero values within the number of allowed nulls.
                Dim iaverageCount As Int32 = 0
                Dim sDebug As String = ""

                sDebug = "Tag: " & raFirstScan.TagNo

                Dim dEntryCumTotal As Decimal = 0
                Dim iMaxEntry As Int32 = -1
                Dim iLastEntryNonZero As Int32 = -1
                For i As Int32 = 0 To listiEntryValues.Count - 1
                    sDebug &= "Entry Index: " & i & " Value: " & listiEntryValues(i) & vbCrLf
                    If (iLastEntryNonZero = 0) And (listiEntryValues(i) = 0) And (iMaxEntry < 0) Then
                        iMaxEntry = i
                    End If
                    ' Zero-gap rule, with c = m_dTrendCoefficient. The first empty bucket of a run
                    ' leaves the total unchanged. The second sets T to c·T/2 + (1 − c)·T. Each
                    ' later one decays T to (1 − c)·T through the general step below. A nonzero
                    ' bucket ends the run and applies T = c·v + (1 − c)·T.
                    If listiEntryValues(i) = 0 Then
                        iaverageCount += 1
                        If (iaverageCount = 1) Then
                            Continue For
                        ElseIf (iaverageCount = 2) Then
                            ' Example with c = 0.75 and entry buckets 4, 0, 0, 2: T becomes 3,
                            ' stays 3, becomes 0.375·3 + 0.25·3 = 1.875, then 0.75·2 + 0.25·1.875
                            ' = 1.96875.
                            dEntryCumTotal = (m_dTrendCoefficient * (dEntryCumTotal / 2)) + ((1 - m_dTrendCoefficient) * dEntryCumTotal)
                            iLastEntryNonZero = dEntryCumTotal / 2
                            Continue For
                        End If
                    Else
                        iaverageCount = 0
                    End If
                    dEntryCumTotal = (m_dTrendCoefficient * listiEntryValues(i)) + ((1 - m_dTrendCoefficient) * dEntryCumTotal)
                    iLastEntryNonZero = listiEntryValues(i)

                Next
                Dim dSmoothedEntry As Decimal = dEntryCumTotal

                ' The exit series reuses the accumulator and the zero-run counter, so both are
                ' reset first.
                dEntryCumTotal = 0
                iaverageCount = 0
                Dim iMaxExit As Int32 = -1
                Dim iLastExitNonZero As Int32 = -1
                For i As Int32 = 0 To listiExitValues.Count - 1
                    sDebug &= "Exit Index: " & i & " Value: " & listiExitValues(i) & vbCrLf

                    If (iLastExitNonZero = 0) And (listiExitValues(i) = 0) And (iMaxExit < 0) Then
                        iMaxExit = i
                    End If

                    If listiExitValues(i) = 0 Then
                        iaverageCount += 1
                        If (iaverageCount = 1) Then
                            Continue For
                        ElseIf (iaverageCount = 2) Then
                            dEntryCumTotal = (m_dTrendCoefficient * (dEntryCumTotal / 2)) + ((1 - m_dTrendCoefficient) * dEntryCumTotal)
                            iLastExitNonZero = dEntryCumTotal / 2
                            Continue For
                        End If
                    Else
                        iaverageCount = 0
                    End If
                    dEntryCumTotal = (m_dTrendCoefficient * listiExitValues(i)) + ((1 - m_dTrendCoefficient) * dEntryCumTotal)
                    iLastExitNonZero = listiExitValues(i)

                Next
                Dim dSmoothedExit As Decimal = dEntryCumTotal

                ' With both sides required, a zero smoothed total on either side gives Nothing.
                ' Otherwise the larger total wins, and a tie goes to the exit branch. The read
                ' returned is the last read of the winning side in list order, so an exit win with
                ' no exit read returns Nothing.
                If ((m_bRequireScanFromBothSides) AndAlso ((dSmoothedEntry = 0) Or (dSmoothedExit = 0))) Then
                    raToUse = Nothing
                ElseIf (dSmoothedEntry > dSmoothedExit) Then
                    ' Example of the percentage test: entry 6 and exit 2 give a 75 percent share.
                    ' That passes a threshold of 70 but fails one of 75, because the share must be
                    ' strictly greater.
                    If (bRequiresMinThreshold) Then
                        Dim dblpercentage As Double = (dSmoothedEntry / (dSmoothedEntry + dSmoothedExit))
                        If ((dblpercentage * 100) > m_iTrendProcessPercentageThreshold) Then
                            ' Debug text is built on every branch but raised only with trend
                            ' debugging on. Rounding is applied only to the raised form.
                            If m_bEnableTrendDebug Then
                                sDebug &= "Min Threshold Return Entry- Tag " & raLastEntry.TagNo & " Percentage = " & Math.Round(dblpercentage, 2) & " Smooth Entry = " & Math.Round(dSmoothedEntry, 2) & " Smooth Exit = " & Math.Round(dSmoothedExit, 2)
                                RaiseRFIDMessage(sDebug, LOG_TYPE.DEBUG, raLastEntry.TagNo)
                            Else
                                sDebug &= "Min Threshold Return Entry- Tag " & raLastEntry.TagNo & " Percentage = " & dblpercentage & " Smooth Entry = " & dSmoothedEntry & " Smooth Exit = " & dSmoothedExit
                            End If
                            raToUse = raLastEntry
                        Else
                            If m_bEnableTrendDebug Then
                                sDebug &= "Min Threshold Return Nothing- Tag " & raLastEntry.TagNo & " Percentage = " & Math.Round(dblpercentage, 2) & " Smooth Entry = " & Math.Round(dSmoothedEntry, 2) & " Smooth Exit = " & Math.Round(dSmoothedExit, 2)
                                RaiseRFIDMessage(sDebug, LOG_TYPE.DEBUG, raLastEntry.TagNo)
                            Else
                                sDebug &= "Min Threshold Return Nothing- Tag " & raLastEntry.TagNo & " Percentage = " & dblpercentage & " Smooth Entry = " & dSmoothedEntry & " Smooth Exit = " & dSmoothedExit
                            End If
                            raToUse = Nothing
                        End If
                    Else
                        If m_bEnableTrendDebug Then
                            sDebug &= "Return Entry- Tag " & raLastEntry.TagNo & " Smooth Entry = " & Math.Round(dSmoothedEntry, 2) & " Smooth Exit = " & Math.Round(dSmoothedExit, 2)
                            RaiseRFIDMessage(sDebug, LOG_TYPE.DEBUG, raLastEntry.TagNo)
                        Else
                            sDebug &= "Return Entry- Tag " & raLastEntry.TagNo & " Smooth Entry = " & dSmoothedEntry & " Smooth Exit = " & dSmoothedExit
                        End If
                        raToUse = raLastEntry
                    End If
                Else
                    If (bRequiresMinThreshold) Then
                        Dim dblpercentage As Double = dSmoothedExit / (dSmoothedEntry + dSmoothedExit)
                        If ((dblpercentage * 100) > m_iTrendProcessPercentageThreshold) Then
                            If m_bEnableTrendDebug Then
                                sDebug &= "Min Threshold Return Exit- Tag " & raFirstScan.TagNo & " Percentage = " & Math.Round(dblpercentage, 2) & " Smooth Entry = " & Math.Round(dSmoothedEntry, 2) & " Smooth Exit = " & Math.Round(dSmoothedExit, 2)
                                RaiseRFIDMessage(sDebug, LOG_TYPE.DEBUG, raFirstScan.TagNo)
                            Else
                                sDebug &= "Min Threshold Return Exit- Tag " & raFirstScan.TagNo & " Percentage = " & dblpercentage & " Smooth Entry = " & dSmoothedEntry & " Smooth Exit = " & dSmoothedExit
                            End If
                            raToUse = raLastExit
                        Else
                            If m_bEnableTrendDebug Then
                                sDebug &= "Min Threshold Return Nothing- Tag " & raFirstScan.TagNo & " Percentage = " & Math.Round(dblpercentage, 2) & " Smooth Entry = " & Math.Round(dSmoothedEntry, 2) & " Smooth Exit = " & Math.Round(dSmoothedExit, 2)
                                RaiseRFIDMessage(sDebug, LOG_TYPE.DEBUG, raFirstScan.TagNo)
                            Else
                                sDebug &= "Min Threshold Return Nothing- Tag " & raFirstScan.TagNo & " Percentage = " & dblpercentage & " Smooth Entry = " & dSmoothedEntry & " Smooth Exit = " & dSmoothedExit
                            End If
                            raToUse = Nothing
                        End If
                    Else
                        If m_bEnableTrendDebug Then
                            sDebug &= "Return Exit- Tag " & raFirstScan.TagNo & " Smooth Entry = " & Math.Round(dSmoothedEntry, 2) & " Smooth Exit = " & Math.Round(dSmoothedExit, 2)
                            RaiseRFIDMessage(sDebug, LOG_TYPE.DEBUG, raFirstScan.TagNo)
                        Else
                            sDebug &= "Return Exit- Tag " & raFirstScan.TagNo & " Smooth Entry = " & dSmoothedEntry & " Smooth Exit = " & dSmoothedExit
                        End If
                        raToUse = raLastExit
                    End If

                End If

            ElseIf (lra.Count = 1) Then
                ' A single read is returned without a both-sides check. The PROTRAC path, by
                ' contrast, returns Nothing for a single read when both sides are required.
                raToUse = lra.Item(0)

            Else
                raToUse = Nothing
            End If

            Return raToUse

        End Function
        'Im sending in first, last, and eval last sequences because for the lotsofstuff method i needed to have multiple first sequences.
        Public Function EvaluateProtractTrendAndProcess(lra As List(Of RecentActivity), ByRef sErr As String, ByRef bRequiresMinThreshold As Boolean, Optional ByRef sMsg As String = "", Optional ByRef debuginfo As cDebugGraphingInfo = Nothing) As RecentActivity

            ' Judges one PROTRAC list. Each read carries a TagSequence from 0 to 255 that wraps,
            ' so the reads are laid into two 256-slot arrays, one per side. Each slot holds the
            ' strongest RSSI seen in the window that ends at the newest read. The method then
            ' trims the trailing slots where only one side still reads, finds the oldest occupied
            ' slot of the cycle and the read that stands for each side, and passes everything to
            ' the selected evaluator.
            If lra.Count > 1 Then

                ''sets sTagNo to compare with the specific tag for debugging.
                Dim sTagNo As String = lra.Item(0).TagNo
                If Not debuginfo Is Nothing Then debuginfo.sTag = sTagNo

                'find last tag to determine which tags to even add to the evaluation list.
                Dim raLastScan As RecentActivity = (From t In lra Order By t.TimeStamp Descending).FirstOrDefault
                Dim dLastTimeStamp As DateTime = raLastScan.TimeStamp


                'the startime for the tags to grab for alogrithm. The last count of Protract seconds.
                Dim dFirstTimeStamp As DateTime = dLastTimeStamp.AddMilliseconds(0 - (m_iTrendIntervalMS * 255))

                ' Indexed by TagSequence, so each stored read must have a sequence from 0 to 255;
                ' any other value throws, and the exception ends the pass in ManagementLoop. A
                ' value of 0 means no read, so an RSSI of exactly 0 cannot be told apart from an
                ' empty slot.
                Dim entryReads(255) As Integer 'rssi value for each entry sequence
                Dim exitReads(255) As Integer

                'these will be used as debugging tools to see the first and last tags on an antenna 1 
                Dim raLastEntry As RecentActivity = Nothing
                Dim raLastExit As RecentActivity = Nothing

                Dim iFirstSequence As Int32 = -1
                ' Holds the sequence of the newest read on either side. It marks the end of the
                ' wrapped range that the evaluators walk.
                Dim iLastEntrySequence As Int32 = raLastScan.TagSequence

                ' The FIRST_SCAN and LAST_SCAN filters set these start sequences. A side left at -1
                ' is treated by processByCenterOfMass as having no scans.
                Dim iEntryStartSequence As Int32 = -1
                Dim iExitStartSequence As Int32 = -1

                ' Newest sequence seen on each side, or -1 when that side has no read in the
                ' window. It is seeded from the newest read and then replaced in the loop by the
                ' sequence of that side's latest read.
                Dim iLastEntrySequenceSeen As Int32 = -1
                Dim iLastExitSequenceSeen As Int32 = -1
                ' A newest read without the entry mode seeds the exit side, even if its modes
                ' include neither entry nor exit.
                If (raLastScan.lAntennaModes.Contains(RFID_ENTRY_MODE.MODE_ENTRY)) Then
                    iLastEntrySequenceSeen = raLastScan.TagSequence
                Else
                    iLastExitSequenceSeen = raLastScan.TagSequence
                End If

                'Find out which tags to send to the calculation for each side
                Dim dFirstEntryTagTime As DateTime = Nothing
                Dim dFirstExitTagTime As DateTime = Nothing
                Dim dLastEntryTagTime As DateTime = Nothing
                Dim dLastExitTagTime As DateTime = Nothing


                ' Only reads strictly newer than dFirstTimeStamp reach the arrays or the side
                ' selection. Older reads in the list are ignored here.
                For Each ra As RecentActivity In lra

                    'make sure the current tag is after the first time stamp
                    If ra.TimeStamp > dFirstTimeStamp Then
                        If ra.lAntennaModes.Contains(RFID_ENTRY_MODE.MODE_ENTRY) Then
                            ' dFirstEntryTagTime starts at DateTime.MinValue and ends as the
                            ' latest entry timestamp. iLastEntrySequenceSeen therefore ends as the
                            ' sequence of the newest entry read.
                            If ra.TimeStamp > dFirstEntryTagTime Then
                                iLastEntrySequenceSeen = ra.TagSequence
                                dFirstEntryTagTime = ra.TimeStamp
                            End If
                            ' The floor applies only when m_iMinRssi is positive. A read below it
                            ' leaves its slot unchanged and shows as 0 in the debug data.
                            If m_iMinRssi > 0 And m_iMinRssi > ra.RSSI Then
                                If Not debuginfo Is Nothing Then
                                    debuginfo.htEntryActivities.Item(ra.TagSequence) = New cDebugInfo(0)
                                End If
                            Else
                                ' Keeps the strongest RSSI per slot. An empty slot takes the read,
                                ' and a filled slot is replaced only by an equal or stronger
                                ' value. Example: reads of 58 and 63 with the same sequence leave
                                ' 63.
                                If entryReads(ra.TagSequence) = 0 Then
                                    entryReads(ra.TagSequence) = ra.RSSI
                                ElseIf entryReads(ra.TagSequence) <= ra.RSSI Then
                                    entryReads(ra.TagSequence) = ra.RSSI
                                End If
                                If Not debuginfo Is Nothing Then
                                    debuginfo.htEntryActivities.Item(ra.TagSequence) = New cDebugInfo(ra.RSSI)
                                End If
                            End If
                            ' Under FIRST_SCAN, the side's earliest read is the one returned for
                            ' that side, and its sequence becomes the side's start. Comparing with
                            ' Nothing tests for DateTime.MinValue, which means no entry read has
                            ' been seen yet.
                            If (m_FilterMode = RFID_FILTER_MODE.FIRST_SCAN) Then
                                If dLastEntryTagTime = Nothing Then
                                    iEntryStartSequence = ra.TagSequence
                                    raLastEntry = ra
                                    dLastEntryTagTime = ra.TimeStamp
                                ElseIf dLastEntryTagTime > ra.TimeStamp Then
                                    iEntryStartSequence = ra.TagSequence
                                    raLastEntry = ra
                                    dLastEntryTagTime = ra.TimeStamp
                                End If
                            ElseIf m_FilterMode = RFID_FILTER_MODE.LAST_SCAN Then
                                ' Under LAST_SCAN, the side's latest read takes that role instead.
                                If dLastEntryTagTime = Nothing Then
                                    iEntryStartSequence = ra.TagSequence
                                    raLastEntry = ra
                                    dLastEntryTagTime = ra.TimeStamp
                                ElseIf dLastEntryTagTime < ra.TimeStamp Then
                                    iEntryStartSequence = ra.TagSequence
                                    raLastEntry = ra
                                    dLastEntryTagTime = ra.TimeStamp
                                End If
                            Else
                                ' Under other filter modes, the start sequences stay -1 and the
                                ' side reads stay Nothing. This alarm is raised once for each read
                                ' in the window.
                                RaiseRFIDMessage("Trend processing cannot support RSSI or NONE FILTER MODE", LOG_TYPE.ALARM)
                            End If
                        ElseIf ra.lAntennaModes.Contains(RFID_ENTRY_MODE.MODE_EXIT) Then
                            ' The exit side mirrors the entry handling above, with its own arrays,
                            ' times and start sequence.
                            If ra.TimeStamp > dFirstExitTagTime Then
                                iLastExitSequenceSeen = ra.TagSequence
                                dFirstExitTagTime = ra.TimeStamp
                            End If
                            If m_iMinRssi > 0 And m_iMinRssi > ra.RSSI Then
                                If Not debuginfo Is Nothing Then
                                    debuginfo.htExitActivities.Item(ra.TagSequence) = New cDebugInfo(0)
                                End If
                            Else
                                If exitReads(ra.TagSequence) = 0 Then
                                    exitReads(ra.TagSequence) = ra.RSSI
                                ElseIf exitReads(ra.TagSequence) <= ra.RSSI Then
                                    exitReads(ra.TagSequence) = ra.RSSI
                                End If
                                If Not debuginfo Is Nothing Then
                                    debuginfo.htExitActivities.Item(ra.TagSequence) = New cDebugInfo(ra.RSSI)
                                End If
                            End If

                            If (m_FilterMode = RFID_FILTER_MODE.FIRST_SCAN) Then
                                If dLastExitTagTime = Nothing Then
                                    iExitStartSequence = ra.TagSequence
                                    raLastExit = ra
                                    dLastExitTagTime = ra.TimeStamp
                                ElseIf dLastExitTagTime > ra.TimeStamp Then
                                    iExitStartSequence = ra.TagSequence
                                    raLastExit = ra
                                    dLastExitTagTime = ra.TimeStamp
                                End If
                            ElseIf m_FilterMode = RFID_FILTER_MODE.LAST_SCAN Then
                                If dLastExitTagTime = Nothing Then
                                    iExitStartSequence = ra.TagSequence
                                    raLastExit = ra
                                    dLastExitTagTime = ra.TimeStamp
                                ElseIf dLastExitTagTime < ra.TimeStamp Then
                                    iExitStartSequence = ra.TagSequence
                                    raLastExit = ra
                                    dLastExitTagTime = ra.TimeStamp
                                End If
                            Else
                                RaiseRFIDMessage("Trend processing cannot support RSSI or NONE FILTER MODES", LOG_TYPE.ALARM)
                            End If
                        End If
                    End If
                Next

                ' By default the range runs up to the newest sequence; the trim below may end it
                ' earlier.
                Dim iLastSequenceToProcess As Int32 = iLastEntrySequence
                'Trimming trailing trailing nulls when different out.
                Dim iDifference As Int32 = 0
                ' Trimming applies only when both sides were seen. It shortens the range by the
                ' gap between the two sides' newest sequences, capped at
                ' m_iNumberOfTrailingNullValuesTrim. If both sides' newest reads share the newest
                ' sequence, nothing is trimmed.
                If (iLastEntrySequenceSeen > -1) And (iLastEntrySequenceSeen < 256) And (iLastExitSequenceSeen > -1) And (iLastExitSequenceSeen < 256) Then
                    If Not ((iLastEntrySequence = iLastEntrySequenceSeen) And iLastEntrySequence = iLastExitSequenceSeen) Then
                        'only case not to get the min of the two seen Exit or entry sequencec
                        If iLastEntrySequence = iLastEntrySequenceSeen Then
                            ' Gap between the sides, counted with wrap. Example: entry newest 10
                            ' and exit newest 7 give 3; entry 2 and exit 250 give 2 + (256 − 250)
                            ' = 8.
                            If iLastEntrySequenceSeen > iLastExitSequenceSeen Then
                                iDifference = iLastEntrySequenceSeen - iLastExitSequenceSeen
                            Else
                                iDifference = iLastEntrySequenceSeen + (256 - iLastExitSequenceSeen)
                            End If
                        ElseIf iLastEntrySequence = iLastExitSequenceSeen Then
                            If iLastExitSequenceSeen > iLastEntrySequenceSeen Then
                                iDifference = iLastExitSequenceSeen - iLastEntrySequenceSeen
                            Else
                                iDifference = iLastExitSequenceSeen + (256 - iLastEntrySequenceSeen)
                            End If
                        End If
                    End If

                    ' Subtracts the smaller of the gap and the trim count. Example: with a trim
                    ' count of 1, newest 10 and a gap of 3, the last slot is 9. With a trim count
                    ' of 5, the same gap gives 7.
                    If iDifference >= m_iNumberOfTrailingNullValuesTrim Then
                        iLastSequenceToProcess = iLastEntrySequence - m_iNumberOfTrailingNullValuesTrim
                    ElseIf iDifference > 0 Then
                        iLastSequenceToProcess = iLastEntrySequence - iDifference
                    End If

                    ' Wraps below zero: newest 0 trimmed by 1 gives 255.
                    If (iLastSequenceToProcess < 0) Then
                        iLastSequenceToProcess = 256 + iLastSequenceToProcess
                    End If

                End If

                ' Walks forward from the slot after the newest sequence, wrapping, to the first
                ' slot with a read on either side. That slot is the oldest of the cycle ending at
                ' the newest scan. Example: newest 10 checks 11 to 255, then 0 to 10. If no slot
                ' holds a read, there is nothing to evaluate.
                Dim iFilteredEntryStartSequence As Int32 = 0
                Do
                    Dim iindex As Int32 = iFilteredEntryStartSequence + iLastEntrySequence + 1
                    If iindex > 255 Then iindex = iindex - 256
                    If (exitReads(iindex) <> 0) Or (entryReads(iindex) <> 0) Then
                        iFirstSequence = iindex
                        Exit Do
                    End If
                    iFilteredEntryStartSequence += 1

                Loop While iFilteredEntryStartSequence < 256
                ' Nothing is returned when every slot is empty, for example when all reads fell
                ' outside the window or under the RSSI floor.
                If iFirstSequence = -1 Then Return Nothing

                Dim raToUse As RecentActivity = Nothing

                Select m_TrendEvaluationMethod
                    ' Arrays are reference types, so slots that processByCenterOfMass fills in
                    ' stay filled for the ProcessBySmooth fallbacks it calls.
                    Case TREND_EVALUATION_METHOD.NONE, TREND_EVALUATION_METHOD.CENTER_OF_MASS
                        raToUse = processByCenterOfMass(entryReads, exitReads, iFirstSequence, iLastEntrySequence, iLastSequenceToProcess, raLastEntry, raLastExit, bRequiresMinThreshold, sMsg, iEntryStartSequence, iExitStartSequence, iLastEntrySequenceSeen, iLastExitSequenceSeen, debuginfo)
                    Case TREND_EVALUATION_METHOD.SMOOTHING
                        raToUse = ProcessBySmooth(entryReads, exitReads, iFirstSequence, iLastEntrySequence, iLastSequenceToProcess, raLastEntry, raLastExit, bRequiresMinThreshold, sMsg, debuginfo)
                    ' HIGH_SEQUENCE ignores the trimmed end and the percentage setting.
                    Case TREND_EVALUATION_METHOD.HIGH_SEQUENCE
                        raToUse = ProcessBySequence(entryReads, exitReads, iFirstSequence, iLastEntrySequence, raLastEntry, raLastExit, sMsg)
                End Select

                ' With debug info, the chosen read's modes decide whether the graph marks an
                ' entry.
                If Not debuginfo Is Nothing Then
                    If raToUse.lAntennaModes.Contains(RFID_ENTRY_MODE.MODE_ENTRY) Then
                        debuginfo.bEntry = True
                    Else
                        debuginfo.bEntry = False
                    End If
                End If

                Return raToUse
            ElseIf lra.Count = 1 Then
                ' A single read counts as one-sided.
                If m_bRequireScanFromBothSides Then
                    Return Nothing
                Else
                    Return lra.Item(0)
                End If
            Else
                Return Nothing

            End If


        End Function
        ''' <summary>
        ''' Center-of-mass evaluator for the slot arrays. It walks the wrapped range from
        ''' iFirstSequence to iLastSequenceToProcess. For each side it keeps a weighted sum of value
        ''' × position and a plain sum. Position is the unwrapped loop index, so order survives the
        ''' rollover. An empty slot is filled from a read just ahead. An unfillable one more than 4
        ''' slots before the end resets both sides' sums. The side whose center comes later wins.
        ''' </summary>
        Private Function processByCenterOfMass(aiEntry() As Integer, aiExit() As Integer, iFirstSequence As Int32, iLastSequence As Int32, iLastSequenceToProcess As Int32, raEntryToUse As RecentActivity, raExitToUse As RecentActivity, bRequiresMinthreshold As Boolean, ByRef sMsg As String, iEntryStartSequence As Int32, iExitStartSequence As Int32, iLastEntrySequence As Int32, iLastExitSequence As Int32, Optional ByRef dgi As cDebugGraphingInfo = Nothing) As RecentActivity
            Dim CalcSmoothedEntryValue As Decimal = 0
            Dim CalcSmoothedExitValue As Decimal = 0
            Dim CalcEntryCheSum As Int32 = 0
            Dim CalcExitCheSum As Int32 = 0
            Dim CalcSmoothEntryAverage As Decimal = 0
            Dim CalcSmoothExitAverage As Decimal = 0
            Dim sTag As String = ""
            If Not raEntryToUse Is Nothing Then
                sTag = raEntryToUse.TagNo
            Else
                sTag = raExitToUse.TagNo
            End If

            sMsg = "Tag: " & sTag & vbCrLf
            Dim sEntryValues As String = ""
            sEntryValues += "Reader, index, raw, used" & vbCrLf

            Dim sExitValues As String = ""
            sExitValues += "Reader, index, raw, used" & vbCrLf

            ' With both sides required, a side whose start sequence is -1 ends the evaluation
            ' here. Only the FIRST_SCAN and LAST_SCAN filters set start sequences, so under any
            ' other filter this returns Nothing whenever both sides are required.
            If (m_bRequireScanFromBothSides) Then
                If ((iEntryStartSequence <= -1) Or (iExitStartSequence <= -1)) Then
                    If m_bEnableTrendDebug Then
                        sMsg &= "Tag only scanned by one reader.  No activity returned. ;" & vbCrLf

                        RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                    End If
                    Return Nothing
                End If
            ElseIf iEntryStartSequence <= -1 Then
                ' Without the both-sides rule, a side with no start sequence returns the other
                ' side's read at once, before any slot is weighed.
                sMsg &= "Activity to use Timestamp: " & raExitToUse.TimeStamp.ToString & vbCrLf
                sMsg &= "Tag only scanned by the Exit Reader ;" & vbCrLf

                If m_bEnableTrendDebug Then
                    RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                End If
                Return raExitToUse
            ElseIf iExitStartSequence <= -1 Then
                sMsg &= "Activity to use Timestamp: " & raEntryToUse.TimeStamp.ToString & vbCrLf
                sMsg &= "Tag only scanned by the Entry Reader ;" & vbCrLf

                If m_bEnableTrendDebug Then
                    RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                End If
                Return raEntryToUse
            End If
            ' One full cycle is the most the walk can take, so it always reaches
            ' iLastSequenceToProcess, where the Exit For in the exit half ends it.
            Dim ilastLoopIndex As Int32 = iFirstSequence + 255

            ' here we look for values in the rfid event list and set the calculation values.
            ' whenever the value is 0, the previous average is combined with the next
            ' non-zero value (within the allowed number of nulls) to fill the gap.
            '
            ' at the end of this loop, we will have the weighted sequence totals and
            ' the read totals for each side, used to find the center of mass.
            For iLoopIndex = iFirstSequence To ilastLoopIndex

                ' Example: with a first slot of 250, loop indices run from 250. Index 259 maps to
                ' slot 3 but keeps the weight 259, so slot 3 counts as later than slot 250.
                Dim iindex As Int32 = iLoopIndex

                If iindex > 255 Then iindex = iindex - 256

                ' Set when the entry half resets the sums for this slot. The exit half then adds
                ' nothing for the same slot.
                Dim bPreviousCurrentValueUsedEntry As Boolean = False
                ' Set when an empty slot was filled from a read ahead. It also makes the debug
                ' text show 0 as the raw value, and the exit half clears and reuses it.
                Dim bPreviousCurrentValueUsed As Boolean = False

                If aiEntry(iindex) = 0 Then

                    ' a zero read after a non-zero value.  This will "smooth" the value 
                    ' instead of just blindly accepting 0 value.
                    bPreviousCurrentValueUsed = False

                    ' Filling happens only while the running value is positive, meaning the
                    ' previous slot held a value or was given one. Example with 2 allowed: a
                    ' running value of 60 and 80 in the next slot give 60 + (80 − 60)/2 = 70. If
                    ' only the slot two ahead holds 80, the result is 60 + 20/3 ≈ 66.67. The
                    ' filled value is written back into the Integer array, rounded.
                    If CalcSmoothEntryAverage > 0 Then

                        ' see if there is a good next value to average with the previous value
                        For iAverageSequence = 0 To m_iNumberOfNullValuesToAverage - 1
                            ' Looks 1 to m_iNumberOfNullValuesToAverage slots ahead. It stops at
                            ' the slot after the newest sequence, so reads beyond the cycle's end
                            ' are not used.
                            Dim iaveragesequenceindex As Int32 = iindex + 1 + iAverageSequence
                            If ((iaveragesequenceindex - 1) = iLastSequence) Or ((iaveragesequenceindex = 0) And (iLastSequence = 255)) Then Exit For
                            If iaveragesequenceindex > 255 Then iaveragesequenceindex = iaveragesequenceindex - 256

                            ' first non zero read of the actual read values assigned to this
                            ' individual tag reading
                            If aiEntry(iaveragesequenceindex) <> 0 Then

                                ' so if we are in the middle of a series of RFID
                                ' entries assigned to this individual tag, we will
                                ' average them here.
                                CalcSmoothEntryAverage = ((aiEntry(iaveragesequenceindex) - CalcSmoothEntryAverage) / (iAverageSequence + 2)) + CalcSmoothEntryAverage


                                'this line sets the current entry reader value in the list
                                'to the average
                                aiEntry(iindex) = CalcSmoothEntryAverage
                                'the weighted sequence total used for the center of mass
                                CalcSmoothedEntryValue += CalcSmoothEntryAverage * iLoopIndex
                                'the total of reads on the reader and antenna, used in the calc later
                                CalcEntryCheSum += CalcSmoothEntryAverage
                                'if the value was averaged, this value gets set to true
                                bPreviousCurrentValueUsed = True


                                ' no need to process any more 0 reads, exit for loop
                                If dgi Is Nothing Then Exit For


                                ' Debug bookkeeping. In both branches the look-ahead ends after
                                ' the first filled slot.
                                If dgi.htEntryActivities.ContainsKey(iindex) Then
                                    DirectCast(dgi.htEntryActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothEntryAverage
                                    Exit For
                                Else
                                    Dim dbgi As New cDebugInfo(0, CalcSmoothEntryAverage)
                                    dgi.htEntryActivities(iindex) = dbgi
                                    Exit For
                                End If

                            End If
                        Next

                    End If

                    ' beginning null entries in an array of entry RFID reads.
                    ' will be for just one reader since the arrays are split
                    ' by the reader rfid events
                    If Not bPreviousCurrentValueUsed Then
                        ' lastIndex is unwrapped past iindex so the distance to the end is right
                        ' across the rollover. Example: last slot 3 and current slot 250 give 259
                        ' − 250 = 9.
                        Dim lastIndex As Int32 = iLastSequenceToProcess
                        If lastIndex < iindex Then
                            lastIndex = lastIndex + 256
                        End If
                        ' Resets are further limited by DetermineProcessZeroOnBothSideAllowed.
                        Dim bProcessZeroOnBothSideAllowed As Boolean = DetermineProcessZeroOnBothSideAllowed(iindex, iFirstSequence, iLastSequenceToProcess, iLastExitSequence, iLastEntrySequence)

                        'if we are more than 4 sequences from the last.
                        If ((lastIndex - iindex) > 4) AndAlso (bProcessZeroOnBothSideAllowed) Then
                            ' An unfilled empty entry slot more than 4 slots before the end clears
                            ' both sides' sums and running values, so reads before it stop
                            ' counting. Example: with the end at 100, an empty slot at 90 (10
                            ' away) resets, while one at 97 (3 away) only adds a zero. The reset
                            ' also sets the flag that makes the exit half add nothing for this
                            ' slot.
                            CalcSmoothedEntryValue = 0
                            CalcEntryCheSum = 0
                            CalcSmoothEntryAverage = 0
                            CalcSmoothedExitValue = 0
                            CalcExitCheSum = 0
                            CalcSmoothExitAverage = 0
                            bPreviousCurrentValueUsedEntry = True
                        Else
                            ' Near the end, the empty slot is kept as a zero. It adds nothing to
                            ' the sums but drops the running value to 0, so a following empty slot
                            ' is not filled.
                            CalcSmoothEntryAverage = aiEntry(iindex)
                            CalcSmoothedEntryValue += aiEntry(iindex) * iLoopIndex
                            CalcEntryCheSum += aiEntry(iindex)
                        End If

                        ' assign the current raw value to the "smoothed value"
                        If Not dgi Is Nothing Then

                            If dgi.htEntryActivities.ContainsKey(iindex) Then
                                DirectCast(dgi.htEntryActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothEntryAverage
                            Else
                                Dim dbgi As New cDebugInfo(0, CalcSmoothEntryAverage)
                                dgi.htEntryActivities(iindex) = dbgi
                            End If
                        End If
                    End If

                Else
                    ' non null value -> here we are setting the current

                    CalcSmoothEntryAverage = aiEntry(iindex)
                    CalcSmoothedEntryValue += aiEntry(iindex) * iLoopIndex
                    CalcEntryCheSum += aiEntry(iindex)

                    If Not dgi Is Nothing Then
                        If dgi.htEntryActivities.ContainsKey(iindex) Then
                            DirectCast(dgi.htEntryActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothEntryAverage
                        Else

                            Dim dbgi As New cDebugInfo(0, CalcSmoothEntryAverage)
                            dgi.htEntryActivities(iindex) = dbgi
                        End If
                    End If
                End If

                If iindex = iLastSequenceToProcess Then
                    If bPreviousCurrentValueUsed Then
                        sEntryValues &= "Entry, " & iindex & ", " & 0 & ", " & CalcSmoothEntryAverage & " LAST ONE USED" & vbCrLf
                    Else
                        sEntryValues &= "Entry, " & iindex & ", " & aiEntry(iindex) & ", " & CalcSmoothEntryAverage & " LAST ONE USED" & vbCrLf
                    End If
                Else
                    If bPreviousCurrentValueUsed Then
                        sEntryValues &= "Entry, " & iindex & ", " & 0 & ", " & CalcSmoothEntryAverage & vbCrLf
                    Else
                        sEntryValues &= "Entry, " & iindex & ", " & aiEntry(iindex) & ", " & CalcSmoothEntryAverage & vbCrLf
                    End If
                End If

                ' The exit half repeats the entry rules for aiExit. The difference is that a fill,
                ' a reset or a plain read is skipped when the entry half reset this slot. A reset
                ' here also clears the entry sums.
                If aiExit(iindex) = 0 Then
                    ' now we are looking for starting values from the exit reads 
                    bPreviousCurrentValueUsed = False

                    If CalcSmoothExitAverage > 0 Then
                        For iAverageSequence = 0 To m_iNumberOfNullValuesToAverage - 1

                            ' extract the next reads event and check for non zero value 
                            Dim iaveragesequenceindex As Int32 = iindex + 1 + iAverageSequence
                            If ((iaveragesequenceindex - 1) = iLastSequence) Or ((iaveragesequenceindex = 0) And (iLastSequence = 255)) Then Exit For
                            If iaveragesequenceindex > 255 Then iaveragesequenceindex = iaveragesequenceindex - 256
                            If aiExit(iaveragesequenceindex) <> 0 Then

                                ' average here for exit reader events
                                If Not bPreviousCurrentValueUsedEntry Then
                                    CalcSmoothExitAverage = ((aiExit(iaveragesequenceindex) - CalcSmoothExitAverage) / (iAverageSequence + 2)) + CalcSmoothExitAverage
                                    aiExit(iindex) = CalcSmoothExitAverage
                                    CalcSmoothedExitValue += CalcSmoothExitAverage * iLoopIndex
                                    CalcExitCheSum = CalcExitCheSum + CalcSmoothExitAverage
                                End If
                                ' Marked as used even when the entry reset suppressed the fill, so
                                ' the exit half neither resets nor adds a zero for this slot.
                                bPreviousCurrentValueUsed = True

                                If dgi Is Nothing Then Exit For
                                If dgi.htExitActivities.ContainsKey(iindex) Then
                                    DirectCast(dgi.htExitActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothExitAverage
                                Else
                                    Dim dbgi As New cDebugInfo(0, CalcSmoothExitAverage)
                                    dgi.htExitActivities(iindex) = dbgi
                                End If

                                Exit For
                            End If
                        Next
                    End If

                    ' no tag data was retrieved from the exit readers, clean the values out
                    ' or put a zero in the smoothed position
                    If Not bPreviousCurrentValueUsed Then
                        If (Not bPreviousCurrentValueUsedEntry) Then

                            Dim lastIndex As Int32 = iLastSequenceToProcess
                            If lastIndex < iindex Then
                                lastIndex = lastIndex + 256
                            End If
                            Dim bProcessZeroOnBothSideAllowed As Boolean = DetermineProcessZeroOnBothSideAllowed(iindex, iFirstSequence, iLastSequenceToProcess, iLastExitSequence, iLastEntrySequence)

                            'if we are more than 4 sequences from the last.
                            If ((lastIndex - iindex) > 4) AndAlso (bProcessZeroOnBothSideAllowed) Then
                                CalcSmoothedEntryValue = 0
                                CalcEntryCheSum = 0
                                CalcSmoothEntryAverage = 0
                                CalcSmoothedExitValue = 0
                                CalcExitCheSum = 0
                                CalcSmoothExitAverage = 0
                            Else
                                CalcSmoothExitAverage = aiExit(iindex)
                                CalcSmoothedExitValue += aiExit(iindex) * iLoopIndex
                                CalcExitCheSum += aiExit(iindex)
                            End If

                        End If
                        ' assign the current raw value to the "smoothed value"
                        If Not dgi Is Nothing Then
                            If dgi.htExitActivities.ContainsKey(iindex) Then
                                DirectCast(dgi.htExitActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothExitAverage
                            Else
                                Dim dbgi As New cDebugInfo(0, CalcSmoothExitAverage)
                                dgi.htExitActivities(iindex) = dbgi
                            End If
                        End If

                    End If

                Else

                    If Not bPreviousCurrentValueUsedEntry Then
                        CalcSmoothExitAverage = aiExit(iindex)
                        CalcSmoothedExitValue += aiExit(iindex) * iLoopIndex
                        CalcExitCheSum += aiExit(iindex)
                    End If

                    If Not dgi Is Nothing Then
                        If dgi.htExitActivities.ContainsKey(iindex) Then
                            DirectCast(dgi.htExitActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothExitAverage
                        Else
                            Dim dbgi As New cDebugInfo(0, CalcSmoothExitAverage)
                            dgi.htExitActivities(iindex) = dbgi
                        End If
                    End If
                End If
                If iindex = iLastSequenceToProcess Then
                    If bPreviousCurrentValueUsed Then
                        sExitValues &= "Exit, " & iindex & ", " & 0 & ", " & CalcSmoothExitAverage & " LAST ONE USED" & vbCrLf

                    Else
                        sExitValues &= "Exit, " & iindex & ", " & aiExit(iindex) & ", " & CalcSmoothExitAverage & " LAST ONE USED" & vbCrLf
                    End If
                    ' The walk ends here, after both sides have processed iLastSequenceToProcess.
                    ' Trimmed slots beyond it are not weighed.
                    Exit For
                End If

                If bPreviousCurrentValueUsed Then
                    sExitValues &= "Exit, " & iindex & ", " & 0 & ", " & CalcSmoothExitAverage & vbCrLf
                Else
                    sExitValues &= "Exit, " & iindex & ", " & aiExit(iindex) & ", " & CalcSmoothExitAverage & vbCrLf
                End If
            Next

            If Not dgi Is Nothing Then dgi.iLastindex = iLastSequence

            sMsg &= sEntryValues & sExitValues


            ' If either side's plain sum is below 1, that side has no center. The choice then
            ' passes to ProcessBySmooth, using the arrays as they were filled here.
            If (CalcExitCheSum < 1) Or (CalcEntryCheSum < 1) Then
                If m_bEnableTrendDebug Then
                    sMsg &= "Tag only scanned by one reader.  No activity returned. " & vbCrLf

                    RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                End If

                Return ProcessBySmooth(aiEntry, aiExit, iFirstSequence, iLastSequence, iLastSequenceToProcess, raEntryToUse, raExitToUse, bRequiresMinthreshold, sMsg, dgi)
            ElseIf (CalcEntryCheSum < 1) Then
                sMsg &= "Activity to use Timestamp: " & raExitToUse.TimeStamp.ToString & vbCrLf
                sMsg &= "Tag only scanned by the Exit Reader " & vbCrLf
                If m_bEnableTrendDebug Then
                    RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                End If

                Return raExitToUse
            ElseIf (CalcExitCheSum < 1) Then
                sMsg &= "Activity to use Timestamp: " & raEntryToUse.TimeStamp.ToString & vbCrLf
                sMsg &= "Tag only scanned by the Entry Reader " & vbCrLf
                If m_bEnableTrendDebug Then
                    RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                End If

                Return raEntryToUse
            Else


                ' Center of mass of each side, as an unwrapped position. Example: entry values 50
                ' at 10 and 70 at 11 give (500 + 770)/120 ≈ 10.58.
                Dim CalcEntryCenterOfMass As Decimal = (CalcSmoothedEntryValue / CalcEntryCheSum)
                Dim CalcExitCenterOfMass As Decimal = (CalcSmoothedExitValue / CalcExitCheSum)

                ' Maps the unwrapped centers back onto 0 to 255, so 258.4 becomes 2.4, only when
                ' both are past 255; a pair across the rollover keeps its order.
                If CalcEntryCenterOfMass > 255 AndAlso CalcExitCenterOfMass > 255 Then
                    CalcEntryCenterOfMass = CalcEntryCenterOfMass - 256
                    CalcExitCenterOfMass = CalcExitCenterOfMass - 256
                End If

                If Not dgi Is Nothing Then
                    dgi.dEntryCenter = CalcEntryCenterOfMass
                    dgi.dExitCenter = CalcExitCenterOfMass
                    dgi.dDifference = Math.Abs(CalcEntryCenterOfMass - CalcExitCenterOfMass)
                End If

                Dim raReturn As RecentActivity = Nothing

                'When the centers are close together, check if the tag left the same way it came in.
                'This was implemented because of the delay in the smoothing mechanism.
                Dim dAverageEntryfromclosestreads As Decimal = 0
                Dim dAverageEntryClosetoLast As Decimal = 0
                Dim dAverageExitfromClosestreads As Decimal = 0
                Dim dAverageExitClosetoLast As Decimal = 0

                ' Centers closer together than the limit are checked against the values at the two
                ' ends of the range. Example: centers 120.4 and 121.1 with a limit of 2 are
                ' checked.
                If m_dMinimumDifferenceToAverageOutsideScans > 0 AndAlso Math.Abs(CalcEntryCenterOfMass - CalcExitCenterOfMass) < m_dMinimumDifferenceToAverageOutsideScans AndAlso m_iOutsideScansToAverage > 0 Then

                    ' Averages the first N slots from iFirstSequence and the last N slots back
                    ' from iLastSequenceToProcess on each side, wrapping both ways. It uses the
                    ' arrays after the gap filling above. Example: N = 3 and starting entry slots
                    ' 40, 50, 60 average 50.
                    For iLoopIndex = 0 To m_iOutsideScansToAverage - 1
                        Dim iindexFirst As Int32 = iFirstSequence + iLoopIndex
                        If iindexFirst > 255 Then iindexFirst = iindexFirst - 256
                        dAverageEntryfromclosestreads += aiEntry(iindexFirst)
                        dAverageExitfromClosestreads += aiExit(iindexFirst)
                        Dim iindexLast As Int32 = iLastSequenceToProcess - iLoopIndex
                        If iindexLast < 0 Then iindexLast = iindexLast + 256
                        dAverageEntryClosetoLast += aiEntry(iindexLast)
                        dAverageExitClosetoLast += aiExit(iindexLast)
                    Next

                    dAverageEntryfromclosestreads = dAverageEntryfromclosestreads / m_iOutsideScansToAverage
                    dAverageExitfromClosestreads = dAverageExitfromClosestreads / m_iOutsideScansToAverage
                    dAverageEntryClosetoLast = dAverageEntryClosetoLast / m_iOutsideScansToAverage
                    dAverageExitClosetoLast = dAverageExitClosetoLast / m_iOutsideScansToAverage

                    If Not dgi Is Nothing Then
                        dgi.EntryAverageStart = dAverageEntryfromclosestreads
                        dgi.ExitAverageStart = dAverageExitfromClosestreads
                        dgi.EntryAverageEnd = dAverageEntryClosetoLast
                        dgi.ExitAverageEnd = dAverageExitClosetoLast
                    End If

                    ' If the same side is stronger at both the start and the end of the range,
                    ' that side's read is returned with bReturnedSameDirection set. Mixed ends
                    ' fall through to the centers.
                    If dAverageEntryfromclosestreads > dAverageExitfromClosestreads And dAverageEntryClosetoLast > dAverageExitClosetoLast Then
                        sMsg &= "Return Entry- Tag " & raEntryToUse.TagNo & " Center Entry = " & CalcEntryCenterOfMass & " Center Exit = " & CalcExitCenterOfMass & "Tag left the same way it came in. " & vbCrLf & ";"
                        If m_bEnableTrendDebug Then
                            RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                        End If

                        raReturn = raEntryToUse
                        If (Not dgi Is Nothing) Then
                            dgi.SameDirection = True
                        End If
                        ' The flag is set on the RecentActivity object itself, which is also an
                        ' item of the judged list.
                        raReturn.bReturnedSameDirection = True

                    ElseIf dAverageExitfromClosestreads > dAverageEntryfromclosestreads And dAverageExitClosetoLast > dAverageEntryClosetoLast Then
                        sMsg &= "Return Exit- Tag " & raExitToUse.TagNo & " Center Entry = " & CalcEntryCenterOfMass & " Center Exit = " & CalcExitCenterOfMass & "Tag left the same way it came in. " & vbCrLf & ";"
                        If m_bEnableTrendDebug Then
                            RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                        End If

                        raReturn = raExitToUse
                        If (Not dgi Is Nothing) Then
                            dgi.SameDirection = True
                        End If
                        raReturn.bReturnedSameDirection = True
                    Else
                        If (Not dgi Is Nothing) Then
                            dgi.SameDirection = False
                        End If

                    End If
                End If
                ' The later center wins. An entry center below the exit center means the exit-side
                ' reads weigh in later, so the exit read is returned. Example: entry 12.3 and exit
                ' 15.8 give exit. Equal centers go to ProcessBySmooth, called with no message and
                ' no debug info.
                If raReturn Is Nothing Then
                    If (Not dgi Is Nothing) Then
                        dgi.SameDirection = False
                    End If
                    'no reconciliating factor for entry and exit, use the centers of mass
                    If CalcEntryCenterOfMass < CalcExitCenterOfMass Then
                        sMsg &= "Return Exit- Tag " & raExitToUse.TagNo & " Center Entry = " & CalcEntryCenterOfMass & " Center Exit = " & CalcExitCenterOfMass & vbCrLf & ";"
                        If m_bEnableTrendDebug Then
                            RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                        End If

                        raReturn = raExitToUse
                        raReturn.bReturnedSameDirection = False
                    ElseIf CalcEntryCenterOfMass > CalcExitCenterOfMass Then

                        sMsg &= "Return Entry- Tag " & raEntryToUse.TagNo & " Center Entry = " & CalcEntryCenterOfMass & " Center Exit = " & CalcExitCenterOfMass & vbCrLf & ";"
                        If m_bEnableTrendDebug Then
                            RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                        End If

                        raReturn = raEntryToUse
                        raReturn.bReturnedSameDirection = False
                    Else
                        raReturn = ProcessBySmooth(aiEntry, aiExit, iFirstSequence, iLastSequence, iLastSequenceToProcess, raEntryToUse, raExitToUse, bRequiresMinthreshold, "", Nothing)
                        If raReturn Is Nothing Then Return Nothing
                        raReturn.bReturnedSameDirection = False
                    End If
                End If

                ' Both centers, after any wrap adjustment, are stored on the returned read.
                raReturn.dEvaluationResultEntry = CalcEntryCenterOfMass
                raReturn.dEvaluationResultExit = CalcExitCenterOfMass
                Return raReturn

            End If

        End Function

        ''' <summary>
        ''' Decides whether an unfilled empty slot in processByCenterOfMass may reset the sums. It
        ''' returns a Boolean boxed as Object, which the caller assigns to a Boolean. When the range
        ''' starts and ends on the same slot, resets never happen.
        ''' </summary>
        Private Function DetermineProcessZeroOnBothSideAllowed(iindex As Int32, iFirstSequence As Int32, iLastSequenceToProcess As Int32, iLastExitSequence As Int32, iLastEntrySequence As Int32) As Object
            Dim bAllowed As Boolean = True

            ' Unwrapped range: once the slot is at or past either side's newest read, no reset is
            ' allowed. Example: first 10, last 40, entry newest 35, exit newest 38; slot 36 is
            ' past 35, so there is no reset.
            If (iFirstSequence < iLastSequenceToProcess) Then
                If (iLastExitSequence <= iindex) Or (iLastEntrySequence <= iindex) Then
                    bAllowed = False
                End If
            ElseIf (iFirstSequence = iLastSequenceToProcess) Then
                bAllowed = False
            Else
                ' Wrapped range, slot in the upper part at or after iFirstSequence. A reset is
                ' blocked only by a side whose newest read also lies above iFirstSequence and at
                ' or before this slot.
                If (iindex >= iFirstSequence) Then
                    If ((iLastEntrySequence > iFirstSequence) And (iLastEntrySequence <= iindex)) Or ((iLastExitSequence > iFirstSequence) And (iLastExitSequence <= iindex)) Then
                        bAllowed = False
                    End If
                ElseIf (iindex <= iLastSequenceToProcess) AndAlso ((iLastEntrySequence <= iindex) Or (iLastExitSequence <= iindex)) Then
                    ' Wrapped range, slot in the lower part up to the last slot. A reset is
                    ' blocked by a side whose newest sequence is at or before this slot.
                    bAllowed = False
                End If
            End If

            Return bAllowed
        End Function

        ''' <summary>
        ''' Smoothing evaluator for the slot arrays. Walking from iFirstSequence to the newest
        ''' sequence, it keeps an exponential average s = c·v + (1 − c)·s for each side. An empty
        ''' slot is filled from the first read up to m_iNumberOfNullValuesToAverage slots ahead.
        ''' Each side's s is read at iLastSequenceToProcess. The larger value wins, a tie goes to
        ''' exit, and bRequiresMinthreshold adds the strict percentage test.
        ''' </summary>
        Private Function ProcessBySmooth(aiEntry() As Integer, aiExit() As Integer, iFirstSequence As Int32, iLastSequence As Int32, iLastSequenceToProcess As Int32, raEntryToUse As RecentActivity, raExitToUse As RecentActivity, bRequiresMinthreshold As Boolean, Optional ByRef sMsg As String = "", Optional ByRef dgi As cDebugGraphingInfo = Nothing) As RecentActivity

            Dim sTag As String = ""
            If raEntryToUse Is Nothing Then
                sTag = raExitToUse.TagNo
            Else
                sTag = raEntryToUse.TagNo
            End If

            Dim sEntryValues As String = ""

            sEntryValues = "Tag: " & sTag & vbCrLf
            sEntryValues &= "Reader, index, raw, actual used, smoothed" & vbCrLf
            Dim sExitValues As String = ""

            sExitValues &= "Reader, index, raw, actual used, smoothed" & vbCrLf

            Dim CalcSmoothedEntryValue As Decimal = 0
            Dim CalcSmoothedExitValue As Decimal = 0

            Dim CalcSmoothEntryAverage As Decimal = 0
            Dim CalcSmoothExitAverage As Decimal = 0

            Dim CalcSmoothedEntryValueToTake As Decimal = 0
            Dim CalcSmoothedExitValueToTake As Decimal = 0

            ' Walks at most one full cycle. The exit at the newest sequence normally ends it
            ' first.
            For iLoopIndex = 0 To 255

                ' Slots are visited in wrapped order. Unlike processByCenterOfMass, position plays
                ' no part in the value.
                Dim iindex As Int32 = iFirstSequence + iLoopIndex
                If iindex > 255 Then iindex = iindex - 256

                If aiEntry(iindex) = 0 Then
                    Dim bPreviousCurrentValueUsedEntry As Boolean = False
                    'Okay this thing needs to look forward until it finds a nonzero value.
                    ' if it hits the end. of all likelihood it won't need to process this so it can just go through the loop again.
                    ' looking for the next non zero value until it hits the end. If it can't find one, the algorithm will operate 
                    ' on pure incoming values, which is fine.
                    For iSmoothSequence = 0 To m_iNumberOfNullValuesToAverage - 1

                        ' Same look-ahead as processByCenterOfMass, but the fill value is used
                        ' only in the running average and is not written back into the array.
                        Dim iseqIndex As Int32 = iindex + 1 + iSmoothSequence
                        'This if statement checks the case where the sequence reaches the last in either the range of 0-1 less than the end index,
                        'or the sequence equals the end index, which is the last index in the for loop. The first case this is true is if a tag hangs around the last reader
                        ' and then leaves. The second happens only when the reader is the entrance reader and the last index begins the loop
                        If ((iseqIndex - 1) = iLastSequence) Or ((iseqIndex = 0) And (iLastSequence = 255)) Then Exit For
                        If iseqIndex > 255 Then iseqIndex = iseqIndex - 256
                        If aiEntry(iseqIndex) <> 0 Then
                            ' Example with c = 0.8 and slots 50, 0, 70: s starts at 40. The gap
                            ' takes 50 + (70 − 50)/2 = 60, so s = 48 + 8 = 56. Then s = 56 + 11.2
                            ' = 67.2.
                            CalcSmoothEntryAverage = ((aiEntry(iseqIndex) - CalcSmoothEntryAverage) / (iSmoothSequence + 2)) + CalcSmoothEntryAverage
                            CalcSmoothedEntryValue = (m_dTrendCoefficient * CalcSmoothEntryAverage) + ((1 - m_dTrendCoefficient) * CalcSmoothedEntryValue)
                            bPreviousCurrentValueUsedEntry = True
                            If dgi Is Nothing Then Exit For
                            If dgi.htEntryActivities.ContainsKey(iindex) Then
                                DirectCast(dgi.htEntryActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothedEntryValue
                                Exit For
                            Else
                                Dim dbgi As New cDebugInfo(0, CalcSmoothedEntryValue)
                                dgi.htEntryActivities(iindex) = dbgi
                                Exit For
                            End If
                        End If
                    Next
                    If Not bPreviousCurrentValueUsedEntry Then
                        ' With no read ahead, the slot counts as 0 and s decays to (1 − c)·s. For
                        ' example, 67.2 becomes 13.44 with c = 0.8.
                        CalcSmoothEntryAverage = aiEntry(iindex)

                        CalcSmoothedEntryValue = (m_dTrendCoefficient * CalcSmoothEntryAverage) + ((1 - m_dTrendCoefficient) * CalcSmoothedEntryValue)

                        If Not dgi Is Nothing Then
                            If dgi.htEntryActivities.ContainsKey(iindex) Then
                                DirectCast(dgi.htEntryActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothedEntryValue
                            Else
                                Dim dbgi As New cDebugInfo(0, CalcSmoothedEntryValue)
                                dgi.htEntryActivities(iindex) = dbgi
                            End If
                        End If
                    End If
                Else

                    CalcSmoothEntryAverage = aiEntry(iindex)

                    CalcSmoothedEntryValue = (m_dTrendCoefficient * CalcSmoothEntryAverage) + ((1 - m_dTrendCoefficient) * CalcSmoothedEntryValue)
                    If Not dgi Is Nothing Then
                        If dgi.htEntryActivities.ContainsKey(iindex) Then
                            DirectCast(dgi.htEntryActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothedEntryValue
                        Else
                            Dim dbgi As New cDebugInfo(0, CalcSmoothedEntryValue)
                            dgi.htEntryActivities(iindex) = dbgi
                        End If
                    End If

                End If

                ' The values used are those at iLastSequenceToProcess, not at the newest slot.
                ' Walking on to the newest slot only adds to the debug output.
                If iLastSequenceToProcess = iindex Then
                    CalcSmoothedEntryValueToTake = CalcSmoothedEntryValue
                    sEntryValues &= "Entry, " & iindex & ", " & aiEntry(iindex) & ", " & CalcSmoothEntryAverage & ", " & CalcSmoothedEntryValue & "Used This One!!!" & vbCrLf
                Else
                    sEntryValues &= "Entry, " & iindex & ", " & aiEntry(iindex) & ", " & CalcSmoothEntryAverage & ", " & CalcSmoothedEntryValue & vbCrLf
                End If
                ' The exit side follows the same rules with its own running values.
                If (aiExit(iindex) = 0) Then
                    Dim bPreviousCurrentValueUsedExit As Boolean = False
                    For iSmoothSequence = 0 To m_iNumberOfNullValuesToAverage - 1
                        Dim iseqIndex As Int32 = iindex + 1 + iSmoothSequence
                        If ((iseqIndex - 1) = iLastSequence) Or ((iseqIndex = 0) And (iLastSequence = 255)) Then Exit For
                        If iseqIndex > 255 Then iseqIndex = iseqIndex - 256
                        If aiExit(iseqIndex) <> 0 Then
                            CalcSmoothExitAverage = ((aiExit(iseqIndex) - CalcSmoothExitAverage) / (iSmoothSequence + 2)) + CalcSmoothExitAverage
                            CalcSmoothedExitValue = (m_dTrendCoefficient * CalcSmoothExitAverage) + ((1 - m_dTrendCoefficient) * CalcSmoothedExitValue)
                            bPreviousCurrentValueUsedExit = True
                            If dgi Is Nothing Then Exit For
                            If dgi.htExitActivities.ContainsKey(iindex) Then
                                DirectCast(dgi.htExitActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothedExitValue
                                Exit For
                            Else
                                Dim dbgi As New cDebugInfo(0, CalcSmoothedExitValue)
                                dgi.htExitActivities(iindex) = dbgi
                                Exit For
                            End If
                        End If
                    Next
                    If bPreviousCurrentValueUsedExit = False Then
                        CalcSmoothExitAverage = aiExit(iindex)

                        CalcSmoothedExitValue = (m_dTrendCoefficient * CalcSmoothExitAverage) + ((1 - m_dTrendCoefficient) * CalcSmoothedExitValue)
                        If Not dgi Is Nothing Then
                            If dgi.htExitActivities.ContainsKey(iindex) Then
                                DirectCast(dgi.htExitActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothedExitValue
                            Else
                                Dim dbgi As New cDebugInfo(0, CalcSmoothedExitValue)
                                dgi.htExitActivities(iindex) = dbgi
                            End If
                        End If
                    End If

                Else
                    CalcSmoothExitAverage = aiExit(iindex)

                    CalcSmoothedExitValue = (m_dTrendCoefficient * CalcSmoothExitAverage) + ((1 - m_dTrendCoefficient) * CalcSmoothedExitValue)

                    If Not dgi Is Nothing Then
                        If dgi.htExitActivities.ContainsKey(iindex) Then
                            DirectCast(dgi.htExitActivities(iindex), cDebugInfo).dSmoothedValue = CalcSmoothedExitValue
                        Else
                            Dim dbgi As New cDebugInfo(0, CalcSmoothedExitValue)
                            dgi.htExitActivities(iindex) = dbgi
                        End If
                    End If
                End If
                If iLastSequenceToProcess = iindex Then
                    CalcSmoothedExitValueToTake = CalcSmoothedExitValue
                    sExitValues &= "Exit, " & iindex & ", " & aiExit(iindex) & ", " & CalcSmoothExitAverage & ", " & CalcSmoothedExitValue & "Used This One!!!" & vbCrLf
                Else
                    sExitValues &= "Exit, " & iindex & ", " & aiExit(iindex) & ", " & CalcSmoothExitAverage & ", " & CalcSmoothedExitValue & vbCrLf
                End If

                'if the index reaches the last index in the for loop, break the loop. It needed to process the last sequence value to get it to count for the second to last index, which is iLastSequence
                If iindex = iLastSequence Then
                    Exit For
                End If
            Next
            If Not dgi Is Nothing Then dgi.iLastindex = iLastSequence


            ' A zero value at the chosen slot on either side counts as not scanned. sMsg is left
            ' unchanged on this path.
            If m_bRequireScanFromBothSides AndAlso ((CalcSmoothedEntryValueToTake = 0) Or (CalcSmoothedExitValueToTake = 0)) Then
                Dim outPutMsg As String = "Return Nothing- Tag " & sTag & " Must be scanned by both Entry and Exit readers"
                If m_bEnableTrendDebug Then RaiseRFIDMessage(outPutMsg, LOG_TYPE.DEBUG, sTag)
                Return Nothing
            Else
                sMsg = sEntryValues & sExitValues
                ' Example of the threshold test: entry 67.2 and exit 13.44 give a share of about
                ' 83 percent, which is accepted with a threshold of 80.
                If (CalcSmoothedEntryValueToTake > CalcSmoothedExitValueToTake) Then
                    sMsg &= "Activity to use Timestamp: " & raEntryToUse.TimeStamp.ToString & vbCrLf

                    If bRequiresMinthreshold Then
                        Dim dblpercentage As Double = (CalcSmoothedEntryValueToTake / (CalcSmoothedEntryValueToTake + CalcSmoothedExitValueToTake))
                        If ((dblpercentage * 100) > m_iTrendProcessPercentageThreshold) Then
                            sMsg &= "Min Threshold Entry- Tag " & raEntryToUse.TagNo & " Percentage = " & dblpercentage & " Smooth Entry = " & CalcSmoothedEntryValueToTake & " Smooth Exit = " & CalcSmoothedExitValueToTake & vbCrLf & ";"
                            If m_bEnableTrendDebug Then RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                            Return raEntryToUse
                        Else
                            sMsg &= "Min Threshold Return Nothing- Tag " & raEntryToUse.TagNo & " Percentage = " & dblpercentage & " Smooth Entry = " & CalcSmoothedEntryValueToTake & " Smooth Exit = " & CalcSmoothedExitValueToTake & vbCrLf & ";"
                            If m_bEnableTrendDebug Then RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                            Return Nothing
                        End If
                    Else
                        sMsg &= "Return Entry- Tag " & raEntryToUse.TagNo & " Smooth Entry = " & CalcSmoothedEntryValueToTake & " Smooth Exit = " & CalcSmoothedExitValueToTake & vbCrLf & ";"
                        If m_bEnableTrendDebug Then RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                        Return raEntryToUse
                    End If
                Else
                    sMsg &= "Activity to use Timestamp: " & raExitToUse.TimeStamp.ToString & vbCrLf
                    If bRequiresMinthreshold Then
                        Dim dblpercentage As Double = (CalcSmoothedExitValueToTake / (CalcSmoothedEntryValueToTake + CalcSmoothedExitValueToTake))
                        If ((dblpercentage * 100) > m_iTrendProcessPercentageThreshold) Then
                            sMsg &= "Min Threshold Exit- Tag " & raExitToUse.TagNo & " Percentage = " & dblpercentage & " Smooth Entry = " & CalcSmoothedEntryValueToTake & " Smooth Exit = " & CalcSmoothedExitValueToTake & vbCrLf & ";"
                            If m_bEnableTrendDebug Then RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                            Return raExitToUse
                        Else
                            sMsg &= "Min Threshold Return Nothing- Tag " & raExitToUse.TagNo & " Percentage = " & dblpercentage & " Smooth Entry = " & CalcSmoothedEntryValueToTake & " Smooth Exit = " & CalcSmoothedExitValueToTake & vbCrLf & ";"
                            If m_bEnableTrendDebug Then RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                            Return Nothing
                        End If
                    Else
                        sMsg &= "Return Exit- Tag " & raExitToUse.TagNo & " Smooth Entry = " & CalcSmoothedEntryValueToTake & " Smooth Exit = " & CalcSmoothedExitValueToTake & vbCrLf & ";"
                        If m_bEnableTrendDebug Then RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                        Return raExitToUse
                    End If

                End If

            End If

        End Function
        Private Function ProcessByLotsOfStuff(aiEntry() As Integer, aiExit() As Integer, iFirstSequence As Int32, iLastSequence As Int32, iLastSequenceToProcess As Int32, raEntryToUse As RecentActivity, raExitToUse As RecentActivity, bRequiresMinthreshold As Boolean, Optional ByRef sMsg As String = "", Optional ByRef dgi As cDebugGraphingInfo = Nothing) As RecentActivity

            Dim dblseqEnter As Decimal = 0
            Dim dblseqExit As Decimal = 0
            Dim iValueAtSequenceStartEnter As Int32 = aiEntry(iFirstSequence)
            Dim iValueAtSequenceStartExit As Int32 = aiExit(iFirstSequence)
            If iValueAtSequenceStartEnter > 0 Then dblseqExit = +dblseqExit + 1
            If iValueAtSequenceStartExit > 0 Then
                dblseqEnter += 1
            End If

            Dim iValueAtSequenceEndEnter As Int32 = aiEntry(iLastSequence)
            Dim iValueAtSequenceEndExit As Int32 = aiExit(iLastSequence)
            If iValueAtSequenceEndEnter > 0 Then dblseqEnter = +dblseqEnter + 1
            If iValueAtSequenceEndExit > 0 Then dblseqExit = +dblseqExit + 1

            Dim kvpEntryMaxAndIndex As New KeyValuePair(Of Int32, Int32)(-1, -1)
            Dim kvpExitMaxAndIndex As New KeyValuePair(Of Int32, Int32)(-1, -1)

            For iLoopIndex = 0 To 255

                Dim iindex As Int32 = iFirstSequence + iLoopIndex
                If iindex > 255 Then iindex = iindex - 256

                If kvpEntryMaxAndIndex.Value < aiEntry(iindex) Then kvpEntryMaxAndIndex = New KeyValuePair(Of Int32, Int32)(iindex, aiEntry(iindex))
                If kvpExitMaxAndIndex.Value < aiExit(iindex) Then kvpExitMaxAndIndex = New KeyValuePair(Of Int32, Int32)(iindex, aiExit(iindex))

                If iindex = iLastSequence Then Exit For

            Next

            Dim uwEntrySeq As Int32 = -1
            Dim uwExitSeq As Int32 = -1

            If kvpEntryMaxAndIndex.Key > -1 AndAlso kvpExitMaxAndIndex.Key > -1 Then

                If iFirstSequence < kvpEntryMaxAndIndex.Key Then
                    uwEntrySeq = kvpEntryMaxAndIndex.Key - iFirstSequence
                ElseIf iFirstSequence > kvpEntryMaxAndIndex.Key Then
                    uwEntrySeq = 256 - iFirstSequence + kvpEntryMaxAndIndex.Key
                ElseIf iFirstSequence = kvpEntryMaxAndIndex.Key Then
                    uwEntrySeq = 0
                End If

                If iFirstSequence < kvpExitMaxAndIndex.Key Then
                    uwExitSeq = kvpExitMaxAndIndex.Key - iFirstSequence
                ElseIf iFirstSequence > kvpExitMaxAndIndex.Key Then
                    uwExitSeq = 256 - iFirstSequence + kvpExitMaxAndIndex.Key
                ElseIf iFirstSequence = kvpExitMaxAndIndex.Key Then
                    uwExitSeq = 0
                End If

                If uwEntrySeq > uwExitSeq Then
                    dblseqEnter += 1
                ElseIf uwEntrySeq < uwExitSeq Then
                    dblseqExit += 1
                End If
            End If

            ProcessBySmooth(aiEntry, aiExit, iFirstSequence, iLastSequence, iLastSequenceToProcess, raEntryToUse, raExitToUse, bRequiresMinthreshold, sMsg, dgi)

            Dim diEntry As cDebugInfo = DirectCast(dgi.htEntryActivities(dgi.iLastindex), cDebugInfo)
            Dim diExit As cDebugInfo = DirectCast(dgi.htExitActivities(dgi.iLastindex), cDebugInfo)

            If diEntry.dSmoothedValue > diExit.dSmoothedValue Then
                dblseqEnter += 1.5
            Else
                dblseqExit += 1.5
            End If

            If dblseqEnter > dblseqExit Then
                Return raEntryToUse
            Else
                Return raExitToUse
            End If


        End Function
        ''' <summary>
        ''' Peak-position evaluator. It finds each side's strongest slot between iFirstSequence and
        ''' the newest sequence. The read of the side whose peak comes later in that wrapped order
        ''' is returned. When both peaks fall on the same slot, each side's average from that slot
        ''' to the newest decides, and a full tie gives Nothing.
        ''' </summary>
        Private Function ProcessBySequence(aiEntry() As Integer, aiExit() As Integer, iFirstSequence As Int32, iLastSequence As Int32, raEntryToUse As RecentActivity, raExitToUse As RecentActivity, Optional ByRef sMsg As String = "") As RecentActivity
            Dim sTag As String = If(raEntryToUse IsNot Nothing, raEntryToUse.TagNo, raExitToUse.TagNo)
            Dim kvpEntryMaxAndIndex As New KeyValuePair(Of Int32, Int32)(-1, -1)
            Dim kvpExitMaxAndIndex As New KeyValuePair(Of Int32, Int32)(-1, -1)
            ' The strict comparison keeps the earliest slot among equal peaks. The pair starts at
            ' value -1, so an empty slot (0) still sets a key; a side with no read in range keeps
            ' a peak value of 0.
            For iLoopIndex = 0 To 255

                Dim iindex As Int32 = iFirstSequence + iLoopIndex
                If iindex > 255 Then iindex = iindex - 256

                If kvpEntryMaxAndIndex.Value < aiEntry(iindex) Then kvpEntryMaxAndIndex = New KeyValuePair(Of Int32, Int32)(iindex, aiEntry(iindex))
                If kvpExitMaxAndIndex.Value < aiExit(iindex) Then kvpExitMaxAndIndex = New KeyValuePair(Of Int32, Int32)(iindex, aiExit(iindex))

                If iindex = iLastSequence Then Exit For

            Next

            ' A side with no positive value in range fails the both-sides rule.
            If (m_bRequireScanFromBothSides) AndAlso ((kvpEntryMaxAndIndex.Value < 1) Or (kvpExitMaxAndIndex.Value < 1)) Then
                sMsg &= "Return Nothing- Tag " & sTag & " Must be scanned by both Entry and Exit readers"
                If m_bEnableTrendDebug Then RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                Return Nothing
            End If


            Dim iDifEntry As Int32 = 0
            Dim iDifExit As Int32 = 0

            ' Distance of each peak from the start, counted with wrap. Example: with a start of
            ' 250, an entry peak at 3 gives 256 − 250 + 3 = 9 and an exit peak at 252 gives 2, so
            ' entry is later and wins.
            If iFirstSequence < kvpEntryMaxAndIndex.Key Then
                iDifEntry = kvpEntryMaxAndIndex.Key - iFirstSequence
            ElseIf iFirstSequence > kvpEntryMaxAndIndex.Key Then
                iDifEntry = 256 - iFirstSequence + kvpEntryMaxAndIndex.Key
            ElseIf iFirstSequence = kvpEntryMaxAndIndex.Key Then
                iDifEntry = 0
            End If

            If iFirstSequence < kvpExitMaxAndIndex.Key Then
                iDifExit = kvpExitMaxAndIndex.Key - iFirstSequence
            ElseIf iFirstSequence > kvpExitMaxAndIndex.Key Then
                iDifExit = 256 - iFirstSequence + kvpExitMaxAndIndex.Key
            ElseIf iFirstSequence = kvpExitMaxAndIndex.Key Then
                iDifExit = 0
            End If

            ' Holds RFID_ENTRY_MODE values: MODE_ENTRY is 1 and MODE_EXIT is 0, which is what the
            ' literal comparisons at the end test. -1 means no winner.
            Dim iWinner As Int32 = -1

            If iDifEntry > iDifExit Then
                iWinner = RFID_ENTRY_MODE.MODE_ENTRY
            ElseIf iDifEntry < iDifExit Then
                iWinner = RFID_ENTRY_MODE.MODE_EXIT
            ElseIf iDifEntry = iDifExit Then

                ' Equal distances mean both peaks share one slot. The sums run from that slot to
                ' the newest inclusive, so iCount is at least 1.
                Dim iTotalEntry As Int32 = 0
                Dim iTotalExit As Int32 = 0

                Dim iCount As Int32 = 0

                For iLoopIndex = 0 To 255

                    ' Example: both peaks at slot 20 and the newest at 24 give five slots per
                    ' side, and the higher average wins.
                    Dim iindex As Int32 = kvpEntryMaxAndIndex.Key + iLoopIndex
                    If iindex > 255 Then iindex = iindex - 256

                    iTotalEntry += aiEntry(iindex)
                    iTotalExit += aiExit(iindex)
                    iCount += 1

                    If iindex = iLastSequence Then Exit For

                Next

                If iCount > 0 Then

                    Dim dblAverageEntry As Decimal = CDec(iTotalEntry / iCount)
                    Dim dblAverageExit As Decimal = CDec(iTotalExit / iCount)
                    sMsg &= "Averaged on Tie: Entry Average: " & dblAverageEntry & " Exit Average: " & dblAverageExit & vbCrLf
                    If (dblAverageEntry > dblAverageExit) Then
                        iWinner = RFID_ENTRY_MODE.MODE_ENTRY
                    ElseIf (dblAverageEntry < dblAverageExit) Then
                        iWinner = RFID_ENTRY_MODE.MODE_EXIT
                    Else ' we cannot find either entry or exit.  this really should be handled at the server.
                        iWinner = -1
                    End If

                End If


            End If

            If iWinner = 1 Then
                sMsg &= "Used Entry Sequence. Entry- " & kvpEntryMaxAndIndex.Key & ":" & kvpEntryMaxAndIndex.Value & " vs Exit- " & kvpExitMaxAndIndex.Key & ":" & kvpExitMaxAndIndex.Value & vbCrLf & ";"
                If m_bEnableTrendDebug Then RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                Return raEntryToUse
            ElseIf iWinner = 0 Then
                sMsg &= "Used Exit Sequence. Exit- " & kvpExitMaxAndIndex.Key & ":" & kvpExitMaxAndIndex.Value & " vs Entry-" & kvpEntryMaxAndIndex.Key & ":" & kvpEntryMaxAndIndex.Value & vbCrLf & ";"
                If m_bEnableTrendDebug Then RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                Return raExitToUse
            ElseIf iWinner = -1 Then
                sMsg &= "Sequences are equal at highest point. Sequence: " & kvpEntryMaxAndIndex.Key & vbCrLf & ";"
                If m_bEnableTrendDebug Then RaiseRFIDMessage(sMsg, LOG_TYPE.DEBUG, sTag)
                Return Nothing
            Else
                ' we cannot find either entry or exit.  this really should be handled at the server.
                Return Nothing
            End If


        End Function

        ''' <summary>
        ''' Returns the live dictionary itself, not a copy.
        ''' </summary>
        Public Function GetRFIDReaderList() As ConcurrentDictionary(Of Integer, cBaseRFIDClass)

            Return lstreaders

        End Function

        ''' <summary>
        ''' Returns 1 for a connected reader and 0 for a known reader that is not connected or has a
        ''' Nothing entry. An unknown id gives -1. sIPAddress is not set.
        ''' </summary>
        Public Function GetReaderState(iReaderID As Integer, ByRef sIPAddress As String) As Integer

            Dim iState As Integer = -1

            If lstreaders.ContainsKey(iReaderID) Then
                Dim rdr As cBaseRFIDClass = lstreaders.Item(iReaderID)
                If Not rdr Is Nothing AndAlso rdr.Connected Then
                    iState = 1
                Else
                    iState = 0
                End If
            Else
                iState = -1
            End If

            Return iState
        End Function


        ''' <summary>
        ''' Removes the reader's antenna mappings first, so later reads from it are rejected. It
        ''' then closes and drops the reader only when its LocalId matches the key. On a mismatch,
        ''' the mappings are gone but the reader stays.
        ''' </summary>
        Public Sub NotifyReadersRemoval(iReaderID As Integer)

            If lstreaders.ContainsKey(iReaderID) Then
                Dim rdr As cBaseRFIDClass = lstreaders.Item(iReaderID)

                RemoveReaderAntennasFromHash(rdr)

                If rdr.LocalId = iReaderID Then
                    rdr.Close()
                    lstreaders.TryRemove(iReaderID, rdr)
                End If

            End If

        End Sub

        ''' <summary>
        ''' Closes the reader but keeps it and its antenna mappings, unlike NotifyReadersRemoval.
        ''' </summary>
        Public Sub NotifyReadersDisconnect(iReaderID As Integer)

            If lstreaders.ContainsKey(iReaderID) Then
                Dim rdr As cBaseRFIDClass = lstreaders.Item(iReaderID)

                rdr.Close()

            End If

        End Sub

        ''' <summary>
        ''' Undoes the keys that UpdateOrCreateReaderThreadsFromDatabase adds. A clsProtracRFID is
        ''' treated as having only antenna port 1. Other readers remove one key for each port in
        ''' their AntennaInfo.
        ''' </summary>
        Private Sub RemoveReaderAntennasFromHash(r As cBaseRFIDClass)
            Dim rId As RFIDIDAntennaID = Nothing
            Dim mode As LocationMode = Nothing
            If TypeOf r Is clsProtracRFID Then
                rId = New RFIDIDAntennaID(r.LocalId, 1)
                m_cdRFIDReaderIDAntennaID.TryRemove(rId, mode)
            Else
                If Not r.AntennaInfo Is Nothing Then
                    For Each antennaInfo In r.AntennaInfo
                        rId = New RFIDIDAntennaID(r.LocalId, antennaInfo.AntennaPort)
                        m_cdRFIDReaderIDAntennaID.TryRemove(rId, mode)
                    Next
                End If

            End If

        End Sub

        ''' <summary>
        ''' Only cFreedomRFIDThread and clsTagMasterControl readers with the given id act. The port
        ''' and duration reach only the cFreedomRFIDThread call. Other types are skipped, and the
        ''' log message is raised whether or not a reader matched.
        ''' </summary>
        Public Sub NotifyReaderToActuateRelay(bOpenGate As Boolean, iReaderID As Integer, iAntennaPort As Integer, iSeconds As Integer)

            For Each rdr As cBaseRFIDClass In lstreaders.Values

                If TypeOf (rdr) Is cFreedomRFIDThread Then
                    Dim Freedomreader As cFreedomRFIDThread = DirectCast(rdr, cFreedomRFIDThread)
                    If Freedomreader.LocalId = iReaderID Then

                        Freedomreader.NotifyThreadToActuateRelay(iAntennaPort, bOpenGate, iSeconds)

                    End If
                ElseIf TypeOf (rdr) Is clsTagMasterControl Then
                    Dim TagMasterReader As clsTagMasterControl = DirectCast(rdr, clsTagMasterControl)
                    If TagMasterReader.LocalId = iReaderID Then

                        TagMasterReader.NotifyThreadToActuateRelay(bOpenGate)

                    End If
                End If

            Next

            RaiseRFIDMessage("NotifyReadersToActuateRelay called", LOG_TYPE.INFO, "")

        End Sub
        ''' <summary>
        ''' Sends the same badge list and delete list to every clsTagMasterControl reader; other
        ''' types are not told.
        ''' </summary>
        Public Sub NotifyReadersToUpdatePersonel(Optional lsTagNo As List(Of BadgeData) = Nothing, Optional lsTagsToDelete As List(Of String) = Nothing)

            For Each rdr As cBaseRFIDClass In lstreaders.Values

                If TypeOf (rdr) Is clsTagMasterControl Then
                    Dim TagMasterReader As clsTagMasterControl = DirectCast(rdr, clsTagMasterControl)
                    TagMasterReader.NotifyThreadToUpdatePersonel(lsTagNo, lsTagsToDelete)
                End If

            Next

            If m_bDebugRFID Then RaiseRFIDMessage("NotifyReadersToUpdatePersonel called", LOG_TYPE.INFO, "")

        End Sub
        ''' <summary>
        ''' Each cFreedomRFIDThread receives only the user entries whose iRFIDReaderId equals its
        ''' LocalId. It is called even when that list is empty.
        ''' </summary>
        Public Sub NotifyReaderThreadsToUpdatePersonel(lRui As List(Of RFIDUserInfo))
            For Each rdr As cBaseRFIDClass In lstreaders.Values


                If TypeOf (rdr) Is cFreedomRFIDThread Then
                    Dim FreedomReader As cFreedomRFIDThread = DirectCast(rdr, cFreedomRFIDThread)
                    Dim lsr As New List(Of RFIDUserInfo)

                    For Each rui As RFIDUserInfo In lRui
                        If (rui.iRFIDReaderId = FreedomReader.LocalId) Then
                            lsr.Add(rui)
                        End If
                    Next

                    FreedomReader.NotifyThreadToUpdatePersonel(lsr)

                End If


            Next

            If m_bDebugRFID Then RaiseRFIDMessage("NotifyReadersToUpdatePersonel called", LOG_TYPE.INFO, "")
        End Sub
        Public Sub NotifyReadersToDeleteActivities(iReaderId As Int32)

            For Each rdr As cBaseRFIDClass In lstreaders.Values

                If TypeOf (rdr) Is cFreedomRFIDThread Then
                    Dim FreedomReader As cFreedomRFIDThread = DirectCast(rdr, cFreedomRFIDThread)
                    If FreedomReader.LocalId = iReaderId Then
                        FreedomReader.NotifyThreadToDeleteActivities()
                    End If

                End If

            Next

            If m_bDebugRFID Then RaiseRFIDMessage("NotifyReadersToUpdatePersonel called", LOG_TYPE.INFO, "")

        End Sub
        Public Sub NotifyReaderToRestoreFactoryDefaults(iReaderId As Int32)
            For Each rdr As cBaseRFIDClass In lstreaders.Values
                Dim TagMasterReader As clsTagMasterControl = Nothing
                If TypeOf (rdr) Is clsTagMasterControl Then
                    TagMasterReader = DirectCast(rdr, clsTagMasterControl)
                    If TagMasterReader.LocalId = iReaderId Then
                        TagMasterReader.NotifyThreadToRestoreFactoryDefaults()
                    End If
                End If
            Next
        End Sub


        ''' <summary>
        ''' Brings the reader set in line with lReaderInfo. Known readers get their antenna mappings
        ''' and settings refreshed in place, and unknown enabled ones are created by type and added.
        ''' With bKeepAll False, readers whose LocalId is not among the kept or created ids are
        ''' closed and removed. Handlers are then rewired, and only the readers created in this call
        ''' are returned.
        ''' </summary>
        Public Function UpdateOrCreateReaderThreadsFromDatabase(ByVal lReaderInfo As List(Of RFIDReaderInfo), ByVal bKeepAll As Boolean) As List(Of cBaseRFIDClass)

            Dim lReturn As New List(Of cBaseRFIDClass)
            Dim liReaderIDs As New List(Of Integer)
            Dim bReturn As Boolean = False

            For Each ReaderInfo As RFIDReaderInfo In lReaderInfo

                bReturn = False

                'here we check if the reader is already in the dictionary, just needs updating
                If lstreaders.ContainsKey(ReaderInfo.iRFIDReaderID) Then

                    'load up the dictionary that links antenna and rfid reader ID together
                    For Each AntennaInfo As RFIDAntennaInfo In ReaderInfo.lAntennaInfo

                        ' Mappings are added or overwritten per port. A port dropped from the
                        ' record keeps its old mapping.
                        Dim ID As New RFIDIDAntennaID(ReaderInfo.iRFIDReaderID, AntennaInfo.AntennaPort)
                        m_cdRFIDReaderIDAntennaID(ID) = New LocationMode(AntennaInfo)

                    Next

                    Dim rdr As cBaseRFIDClass = lstreaders.Item(ReaderInfo.iRFIDReaderID)
                    ' bEnabled is not checked on this path, so a reader already present is updated
                    ' and kept even when its record is disabled. A Nothing entry falls through to
                    ' the creation path below.
                    If Not rdr Is Nothing Then

                        ''load up the volatile settings
                        If TypeOf (rdr) Is clsTagMasterControl Then
                            Dim TagMasterReader As clsTagMasterControl = DirectCast(rdr, clsTagMasterControl)
                            TagMasterReader.IPAddress = ReaderInfo.sIPAddress

                            TagMasterReader.UserName = ReaderInfo.sUsername
                            TagMasterReader.Password = ReaderInfo.sPassword
                            TagMasterReader.TagCollectionIntervalMS = ReaderInfo.iTagCollectionInterval
                            TagMasterReader.NumberOfMilliSecondsVendGate = ReaderInfo.iNumberofMillisecondsVendGate
                            TagMasterReader.SecondsUntilUpdatePersonel = ReaderInfo.iSecondsUntilUpdatePersonel
                            TagMasterReader.OnlyKnownTags = ReaderInfo.bOnlyKnownTags
                            TagMasterReader.WaitToSendAlarmMS = ReaderInfo.iWaitToSendAlarmMS

                        ElseIf TypeOf rdr Is clsProtracRFID Then
                            Dim ProtracRFIDReader As clsProtracRFID = DirectCast(rdr, clsProtracRFID)
                            ProtracRFIDReader.IPAddress = ReaderInfo.sIPAddress
                            ProtracRFIDReader.TagCollectionIntervalMS = ReaderInfo.iTagCollectionInterval
                            ProtracRFIDReader.ConnectionType = ReaderInfo.iConnectionType
                            ProtracRFIDReader.BaudRate = ReaderInfo.iBaudRate
                            ' ComPort and IsR6000 are copied only for serial connections.
                            If ProtracRFIDReader.ConnectionType = RFID_CONNECTION_MODE.SERIAL Then
                                ProtracRFIDReader.ComPort = ReaderInfo.iComPort
                                ProtracRFIDReader.IsR6000 = ReaderInfo.bIsR6000
                            End If
                            ProtracRFIDReader.WaitToSendAlarmMS = ReaderInfo.iWaitToSendAlarmMS
                            ProtracRFIDReader.NotifyReaderToUpdate()
                        ElseIf TypeOf rdr Is clsImpinjRFID Then
                            Dim ImpinjReader As clsImpinjRFID = DirectCast(rdr, clsImpinjRFID)
                            ImpinjReader.IPAddress = ReaderInfo.sIPAddress
                            ImpinjReader.Session = ReaderInfo.iSession
                            ImpinjReader.SearchMode = ReaderInfo.iSearchMode
                            ImpinjReader.ReaderMode = ReaderInfo.iReaderMode
                            ImpinjReader.AntennaInfo = ConvertXPEAntennaInfoToGeneric(ReaderInfo.lAntennaInfo)
                            ImpinjReader.SingleTagMode = ReaderInfo.bSingleTagMode
                            ImpinjReader.TagCollectionIntervalMS = ReaderInfo.iTagCollectionInterval
                            ImpinjReader.UserName = ReaderInfo.sUsername
                            ImpinjReader.Password = ReaderInfo.sPassword
                            ImpinjReader.RebootAfterFailure = ReaderInfo.iRebootAfterFailures
                            ImpinjReader.KeepAliveTimeout = ReaderInfo.iKeepAliveTimeout
                            ImpinjReader.LinkDownThreshold = ReaderInfo.iLinkDownThreshold
                            ImpinjReader.QueryMode = ReaderInfo.bQueryMode
                            ImpinjReader.WaitToSendAlarmMS = ReaderInfo.iWaitToSendAlarmMS
                            ImpinjReader.ReapplySettings = True
                        ElseIf TypeOf rdr Is clsAlienRFID Then
                            Dim AlienReader As clsAlienRFID = DirectCast(rdr, clsAlienRFID)
                            AlienReader.IPAddress = ReaderInfo.sIPAddress
                            AlienReader.AntennaInfo = ConvertXPEAntennaInfoToGeneric(ReaderInfo.lAntennaInfo)
                            AlienReader.ReapplySettings = True
                            AlienReader.UserName = ReaderInfo.sUsername
                            AlienReader.Password = ReaderInfo.sPassword
                            AlienReader.ConnectionType = ReaderInfo.iConnectionType
                            AlienReader.ComPort = ReaderInfo.iComPort
                            AlienReader.SingleTagMode = ReaderInfo.bSingleTagMode
                            AlienReader.TagCollectionIntervalMS = ReaderInfo.iTagCollectionInterval
                            AlienReader.WaitToSendAlarmMS = ReaderInfo.iWaitToSendAlarmMS
                        ElseIf (TypeOf (rdr) Is cFreedomRFIDThread) Then
                            Dim FreedomReader As cFreedomRFIDThread = DirectCast(rdr, cFreedomRFIDThread)
                            FreedomReader.IPAddress = ReaderInfo.sIPAddress
                            FreedomReader.AntennaInfo = ConvertXPEAntennaInfoToGeneric(ReaderInfo.lAntennaInfo)
                            FreedomReader.Password = ReaderInfo.sPassword
                            FreedomReader.TCPPort = ReaderInfo.iTCPPort
                            FreedomReader.TagCollectionIntervalMS = ReaderInfo.iTagCollectionInterval
                            FreedomReader.OnlyKnownTags = ReaderInfo.bOnlyKnownTags
                            FreedomReader.DaysBetweenPurge = ReaderInfo.DaysBetweenPurge
                            FreedomReader.WaitToSendAlarmMS = ReaderInfo.iWaitToSendAlarmMS
                            FreedomReader.BadgeAllocation = ReaderInfo.iBadgeAllocation
                            FreedomReader.VersionOld = ReaderInfo.FreedomVersionOld
                        End If

                        liReaderIDs.Add(rdr.LocalId)
                        bReturn = True

                        Continue For

                    End If
                End If

                'here we assume that the only way you get to this point is if the reader is no longer in the dictionary
                'so we create a reader of whatever type and add it

                If Not bReturn Then
                    ' A disabled record with no reader present creates nothing and adds no
                    ' mappings.
                    If ReaderInfo.bEnabled Then

                        'fill the dictionary that links antenna and rfid reader ID together
                        For Each AntennaInfo As RFIDAntennaInfo In ReaderInfo.lAntennaInfo

                            Dim ID As New RFIDIDAntennaID(ReaderInfo.iRFIDReaderID, AntennaInfo.AntennaPort)
                            m_cdRFIDReaderIDAntennaID(ID) = New LocationMode(AntennaInfo)

                        Next

                        ' Mappings are added before the type is checked. An enabled record of a
                        ' type not listed here therefore still maps its antennas and is counted as
                        ' kept, although no reader is created.
                        If (ReaderInfo.iTypeId = RFID_READER_TYPES.PROTRAC) Then

                            If ReaderInfo.iConnectionType = RFID_CONNECTION_MODE.SERIAL Then
                                Dim rdr As cBaseRFIDClass = New clsProtracRFID(ReaderInfo.iComPort, ReaderInfo.iBaudRate, ReaderInfo.iRFIDReaderID, False, ReaderInfo.iTagCollectionInterval, ReaderInfo.iWaitToSendAlarmMS, ReaderInfo.bIsR6000)

                                lstreaders(ReaderInfo.iRFIDReaderID) = rdr
                                lReturn.Add(rdr)
                            Else
                                Dim rdr As cBaseRFIDClass = New clsProtracRFID(ReaderInfo.sIPAddress, ReaderInfo.iRFIDReaderID, False, ReaderInfo.iTagCollectionInterval, ReaderInfo.iWaitToSendAlarmMS)
                                lstreaders(ReaderInfo.iRFIDReaderID) = rdr
                                lReturn.Add(rdr)
                            End If

                        ElseIf ReaderInfo.iTypeId = RFID_READER_TYPES.TAGMASTER_XT_3 Then

                            Dim rdr As cBaseRFIDClass = New clsTagMasterControl(ReaderInfo.sIPAddress, ReaderInfo.sUsername, ReaderInfo.sPassword, ReaderInfo.iRFIDReaderID, ReaderInfo.iTagCollectionInterval, ReaderInfo.bOnlyKnownTags, ReaderInfo.iSecondsUntilUpdatePersonel, ReaderInfo.iWaitToSendAlarmMS, m_db)
                            lstreaders(ReaderInfo.iRFIDReaderID) = rdr
                            lReturn.Add(rdr)

                        ElseIf ReaderInfo.iTypeId = RFID_READER_TYPES.IMPINJ Then

                            Dim rdr As cBaseRFIDClass = New clsImpinjRFID(ReaderInfo.sIPAddress, ReaderInfo.sReaderName, ReaderInfo.iRFIDReaderID, ConvertXPEAntennaInfoToGeneric(ReaderInfo.lAntennaInfo), ReaderInfo.iSession, ReaderInfo.iSearchMode, ReaderInfo.iReaderMode, ReaderInfo.bOnlyKnownTags, ReaderInfo.bSingleTagMode, ReaderInfo.iTagCollectionInterval, ReaderInfo.sUsername, ReaderInfo.sPassword, ReaderInfo.iRebootAfterFailures, ReaderInfo.iLinkDownThreshold, ReaderInfo.iKeepAliveTimeout, ReaderInfo.bQueryMode, ReaderInfo.iWaitToSendAlarmMS)
                            lstreaders(ReaderInfo.iRFIDReaderID) = rdr
                            lReturn.Add(rdr)

                        ElseIf ReaderInfo.iTypeId = RFID_READER_TYPES.ALIEN Then
                            If (ReaderInfo.iConnectionType = RFID_CONNECTION_MODE.TCPIP) Then
                                Dim rdr As cBaseRFIDClass = New clsAlienRFID(ReaderInfo.sIPAddress, ReaderInfo.iTCPPort, ReaderInfo.sReaderName, ReaderInfo.iRFIDReaderID, ReaderInfo.sUsername, ReaderInfo.sPassword, ConvertXPEAntennaInfoToGeneric(ReaderInfo.lAntennaInfo), ReaderInfo.bSingleTagMode, ReaderInfo.iTagCollectionInterval, ReaderInfo.iWaitToSendAlarmMS)
                                lstreaders(ReaderInfo.iRFIDReaderID) = rdr
                                lReturn.Add(rdr)
                            Else
                                Dim rdr As cBaseRFIDClass = New clsAlienRFID(ReaderInfo.iComPort, ReaderInfo.sReaderName, ReaderInfo.iRFIDReaderID, ReaderInfo.sUsername, ReaderInfo.sPassword, ConvertXPEAntennaInfoToGeneric(ReaderInfo.lAntennaInfo), ReaderInfo.bSingleTagMode, ReaderInfo.iTagCollectionInterval, ReaderInfo.iWaitToSendAlarmMS)
                                lstreaders(ReaderInfo.iRFIDReaderID) = rdr
                                lReturn.Add(rdr)
                            End If
                        ElseIf ReaderInfo.iTypeId = RFID_READER_TYPES.FREEDOM Then
                            Dim rdr As cBaseRFIDClass = New cFreedomRFIDThread(ReaderInfo.sIPAddress, ReaderInfo.iTCPPort, ReaderInfo.sPassword,
                                                                               ReaderInfo.iRFIDReaderID, ReaderInfo.iTagCollectionInterval, ReaderInfo.FreedomMemory, ReaderInfo.iLastReadByte,
                                                                               SaveMemoryEventCallback, ConvertXPEAntennaInfoToGeneric(ReaderInfo.lAntennaInfo), ReaderInfo.bOnlyKnownTags, ReaderInfo.DaysBetweenPurge,
                                                                               ReaderInfo.iWaitToSendAlarmMS, ReaderInfo.iBadgeAllocation, ReaderInfo.FreedomVersionOld)
                            lstreaders(ReaderInfo.iRFIDReaderID) = rdr
                            lReturn.Add(rdr)
                            ' A new cFreedomRFIDThread triggers SetPersonelToMatch at once instead
                            ' of waiting for the next pass.
                            RaiseEvent SetPersonelToMatch()
                        End If
                        liReaderIDs.Add(ReaderInfo.iRFIDReaderID)
                    End If
                End If


            Next


            ' Values of a ConcurrentDictionary is a snapshot, so removing readers inside this loop
            ' does not disturb it. Readers are matched by LocalId, not by dictionary key.
            If Not bKeepAll AndAlso lstreaders.Count > 0 Then
                For Each rdr As cBaseRFIDClass In lstreaders.Values
                    bReturn = False
                    For Each iId As Integer In liReaderIDs
                        If iId = rdr.LocalId() Then
                            bReturn = True
                            Exit For
                        End If
                    Next
                    If Not bReturn Then
                        ' Mappings are removed before the reader is taken out and closed.
                        RemoveReaderAntennasFromHash(rdr)
                        lstreaders.TryRemove(rdr.LocalId, rdr)
                        rdr.Close()
                        rdr = Nothing
                    End If
                Next
            End If

            ' Rewires handlers for every reader now in the dictionary, including those just
            ' created.
            CreateReaderThreadEvents()

            RaiseRFIDMessage("UpdateOrCreateReaderThreadsFromDatabase Called", LOG_TYPE.INFO, "")
            Return lReturn

        End Function


        ''' <summary>
        ''' Copies only AntennaPort and Power. Mode and location settings stay in the manager's own
        ''' map.
        ''' </summary>
        Private Function ConvertXPEAntennaInfoToGeneric(lRFIDAntennaInfo As List(Of modXPEXPTSharedRFID.RFIDAntennaInfo)) As List(Of RFIDAntenna)
            Dim lReturn As New List(Of RFIDAntenna)

            For Each X As RFIDAntennaInfo In lRFIDAntennaInfo
                Dim ant As New RFIDAntenna
                ant.AntennaPort = X.AntennaPort
                ant.Power = X.Power
                lReturn.Add(ant)
            Next
            Return lReturn

        End Function

        ''' <summary>
        ''' Closes and forgets all readers, then stops the management thread and waits for it for up
        ''' to 10 seconds in 10 ms steps. The wait usually ends within one iSleep period. If Start
        ''' was never called, it always takes the full 10 seconds, since only the loop sets
        ''' m_bThreadDone.
        ''' </summary>
        Public Sub CloseReaderThreads()

            For Each rdr As cBaseRFIDClass In lstreaders.Values
                rdr.Close()
            Next

            lstreaders.Clear()

            m_bAbortThread = True

            Dim dTimeOut As DateTime = Now()
            Dim tsTimeout As New TimeSpan(0, 0, 10)

            Do While (Not m_bThreadDone) AndAlso (Now() - dTimeOut) < tsTimeout
                Thread.Sleep(10)
            Loop

            RaiseRFIDMessage("CloseReaderThreads Called", LOG_TYPE.INFO, "")
        End Sub


        ''' <summary>
        ''' RemoveHandler before AddHandler means repeated calls leave exactly one subscription of
        ''' each handler per reader. Removing a handler that was never added does nothing.
        ''' </summary>
        Private Sub CreateReaderThreadEvents()

            For Each rdr As cBaseRFIDClass In lstreaders.Values
                RemoveHandler rdr.TagsScanned, AddressOf HandleTagsProcessed
                AddHandler rdr.TagsScanned, AddressOf HandleTagsProcessed
                RemoveHandler rdr.NotifyRFIDManager, AddressOf ReaderConnectionChanged
                AddHandler rdr.NotifyRFIDManager, AddressOf ReaderConnectionChanged
            Next

        End Sub

        Public Function GetTagsInFieldForReader(iRFIDReaderID As Integer) As List(Of RFIDTagWithCount)
            If lstreaders.ContainsKey(iRFIDReaderID) Then
                Return lstreaders.Item(iRFIDReaderID).GetTagsInField()
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Runs on whichever thread raised the reader's TagsScanned event. Each tag becomes a
        ''' RecentActivity, gets the settings of its reader and antenna port, and is queued for the
        ''' next pass. Reads from unmapped ports are dropped with an alarm, so reads arriving before
        ''' their antenna is mapped are lost.
        ''' </summary>
        Private Sub HandleTagsProcessed(lTags As List(Of clsRFIDTag), iRFIDID As Integer)

            For Each Tag As clsRFIDTag In lTags
                Dim RA As New RecentActivity(Tag, iRFIDID)
                Dim rfid As New RFIDIDAntennaID(RA.RFIDReaderID, RA.iAntennaPort)

                ' RFIDIDAntennaID has value equality, so a freshly built key finds the stored
                ' entry.
                If m_cdRFIDReaderIDAntennaID.ContainsKey(rfid) Then
                    Dim mode As LocationMode = m_cdRFIDReaderIDAntennaID(rfid)

                    RA.AntennaLocationType = mode.LocationType
                    RA.lAntennaModes = mode.lModes
                    RA.LocationID = mode.iLocation
                    RA.bProcessAsTrend = mode.bProcessAsTrend
                    ' iReaderID comes from the antenna record, not from the reader that raised the
                    ' event. ProcessActivities groups non-trend reads by this value.
                    RA.iReaderID = mode.iReaderId
                    RA.bProcessActivitiesTwice = mode.bProcessActivitiesTwice
                    RA.bProcessOnlyKnownTags = mode.bOnlyKnownTags
                    RA.ReaderType = mode.rReaderType
                    RA.bSingleTagModeScan = mode.bSingleTagMode

                    m_RecentActivityQueue.Enqueue(RA)
                Else
                    RaiseRFIDMessage("Found activity with no Reader/AntennaID in dictionary. RFID Reader ID: " & iRFIDID & " Antenna Port: " & RA.iAntennaPort, LOG_TYPE.ALARM)
                End If

            Next


        End Sub

        ''' <summary>
        ''' Ignores its arguments and recomputes the state from every reader. A reader counts as
        ''' disconnected when it is not Connected and its Disconnect property is False. Any such
        ''' reader sets READER_DISCONNECTED, with one line per reader in sReason. If there are none,
        ''' the state is ACTIVE.
        ''' </summary>
        Private Sub ReaderConnectionChanged(iConnectionStatus As Integer, ilocalId As Integer)

            Dim msg As String = ""

            For Each rdr As cBaseRFIDClass In lstreaders.Values

                If Not rdr.Connected And Not rdr.Disconnect Then
                    msg &= "Reader id " & rdr.LocalId & " disconnected" & vbCrLf
                End If
            Next

            SyncLock m_oErrState
                If msg <> "" Then
                    m_ErrState.ErrorState = ERROR_STATES.READER_DISCONNECTED
                    m_ErrState.sReason = msg
                Else
                    m_ErrState.ErrorState = ERROR_STATES.ACTIVE
                    m_ErrState.sReason = ""
                End If
            End SyncLock

        End Sub

        ''' <summary>
        ''' Stops only the management thread, with the same 10-second wait as CloseReaderThreads.
        ''' Readers are left open and in the dictionary.
        ''' </summary>
        Public Sub Dispose()

            m_bAbortThread = True

            Dim dTimeOut As DateTime = Now()
            Dim tsTimeout As New TimeSpan(0, 0, 10)

            Do While (Not m_bThreadDone) AndAlso (Now() - dTimeOut) < tsTimeout
                Thread.Sleep(10)
            Loop

        End Sub

        ''' <summary>
        ''' Key of the trend lists, equal when Tag and Door match. The hash uses Door when Door is
        ''' -1 and Zone1 and Zone2 otherwise. Since Equals looks only at Tag and Door, equal keys
        ''' hash alike as long as the zones match, which holds while they keep their -1 defaults.
        ''' </summary>
        Private Class TagDoor
            Implements IEquatable(Of TagDoor)

            Public Tag As String = ""
            Public Door As Integer = -1
            Public Zone1 As Integer = -1
            Public Zone2 As Integer = -1

            Public Overloads Function Equals1(other As TagDoor) As Boolean Implements IEquatable(Of TagDoor).Equals
                Return (other.Tag = Tag) And (other.Door = Door)
            End Function
            Public Overrides Function GetHashCode() As Integer

                Dim hash As Long = 23
                hash = hash * 17 + Tag.GetHashCode()
                ' Example for Door 5 with the zone defaults: ((23·17 + h)·17 − 1)·17 − 1, where h
                ' is the tag's hash.
                If (Door = -1) Then
                    hash = hash * 17 + Door.GetHashCode()
                Else
                    hash = hash * 17 + Zone1.GetHashCode()
                    hash = hash * 17 + Zone2.GetHashCode()
                End If

                ' The hash is built in a Long so the multiplications cannot overflow. Caster
                ' overlays an Integer on the Long's first four bytes. On a little-endian platform
                ' this keeps the low 32 bits without the overflow check a CInt conversion would
                ' make.
                Return LongToInteger(hash)
            End Function
            Public Overrides Function Equals(obj As Object) As Boolean
                Return Equals1(CType(obj, TagDoor))
            End Function
            ''' <summary>
            ''' Door takes the read's LocationID, so the entry and exit antennas of one location map
            ''' to the same list.
            ''' </summary>
            Public Sub New(ra As RecentActivity)
                Tag = ra.TagNo
                Door = ra.LocationID
            End Sub
            <StructLayout(LayoutKind.Explicit)> _
            Private Structure Caster
                <FieldOffset(0)> _
                Friend LongValue As Long
                <FieldOffset(0)> _
                Friend IntValue As Integer
            End Structure
            Private Function LongToInteger(value As Long) As Integer
                Dim caster As Caster = Nothing
                caster.LongValue = value
                Return caster.IntValue
            End Function


        End Class
        ''' <summary>
        ''' Key of the antenna map: reader id plus antenna port. It has value equality and the same
        ''' Long-then-truncate hash as TagDoor.
        ''' </summary>
        Private Class RFIDIDAntennaID
            Implements IEquatable(Of RFIDIDAntennaID)

            Public iRFIDReaderID As Int32
            Public iAntennaID As Int32

            Public Overloads Function Equals(other As RFIDIDAntennaID) As Boolean Implements IEquatable(Of RFIDIDAntennaID).Equals

                Return (other.iRFIDReaderID = iRFIDReaderID) And (other.iAntennaID = iAntennaID)

            End Function
            Public Overrides Function GetHashCode() As Integer

                Dim hash As Long = 23
                hash = hash * 17 + iRFIDReaderID.GetHashCode()
                hash = hash * 17 + iAntennaID.GetHashCode()
                Return LongToInteger(hash)
            End Function
            Public Overrides Function Equals(obj As Object) As Boolean
                Return Equals(DirectCast(obj, RFIDIDAntennaID))
            End Function
            Public Sub New(iRFIDID As Int32, iAntenna As Int32)
                iRFIDReaderID = iRFIDID
                iAntennaID = iAntenna
            End Sub
            Public Sub New()

            End Sub
            <StructLayout(LayoutKind.Explicit)> _
            Private Structure Caster
                <FieldOffset(0)> _
                Friend LongValue As Long
                <FieldOffset(0)> _
                Friend IntValue As Integer
            End Structure
            Private Function LongToInteger(value As Long) As Integer
                Dim caster As Caster = Nothing
                caster.LongValue = value
                Return caster.IntValue
            End Function

        End Class
        ''' <summary>
        ''' Per-antenna settings that HandleTagsProcessed copies onto each read: location, entry and
        ''' exit modes, trend flag, reader type and single-tag mode.
        ''' </summary>
        Private Class LocationMode
            Public iReaderId As Integer
            Public LocationType As ANTENNA_LOCATION_TYPES = ANTENNA_LOCATION_TYPES.NONE
            Public iLocation As Integer
            Public lModes As New List(Of Integer)
            Public bProcessAsTrend As Boolean
            Public bProcessActivitiesTwice As Boolean
            Public bOnlyKnownTags As Boolean
            Public bSingleTagMode As Boolean
            Public rReaderType As RFID_READER_TYPES
            Public Sub New(type As ANTENNA_LOCATION_TYPES, iLocationID As Integer, modes As List(Of Integer), ProcessAstrend As Boolean, ReaderId As Integer, ProcessActivitiesTwice As Boolean, rType As RFID_READER_TYPES, OnlyKnownTags As Boolean, bSingleTag As Boolean)
                iReaderId = ReaderId
                LocationType = type
                iLocation = iLocationID
                lModes = modes
                bProcessAsTrend = ProcessAstrend
                bProcessActivitiesTwice = ProcessActivitiesTwice
                bOnlyKnownTags = OnlyKnownTags
                rReaderType = rType
                bSingleTagMode = bSingleTag
            End Sub
            ''' <summary>
            ''' Built from a database antenna record; this is the constructor the manager's own code
            ''' uses.
            ''' </summary>
            Public Sub New(ai As RFIDAntennaInfo)
                iReaderId = ai.ReaderID
                LocationType = ai.LocationType
                iLocation = ai.LocationID
                lModes = ai.liModes
                bProcessAsTrend = ai.bProcessAsTrend
                bProcessActivitiesTwice = ai.bProcessActivitiesTwice
                bOnlyKnownTags = ai.bOnlyKnownTags
                rReaderType = ai.ReaderType
                bSingleTagMode = ai.bSingleTagMode
            End Sub
        End Class

    End Class
    ''' <summary>
    ''' The numeric values matter. ProcessBySequence compares its winner with the literals 1 and 0
    ''' for entry and exit, and uses -1 for no side.
    ''' </summary>
    Public Enum RFID_ENTRY_MODE As Integer
        MODE_NOTSET = -1
        MODE_EXIT = 0
        MODE_ENTRY = 1
    End Enum

End Module
