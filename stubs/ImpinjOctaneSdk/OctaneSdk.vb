' Stand-in for the Impinj Octane SDK (Impinj.OctaneSdk), which is not served: only the members that
' RalvariaRFID's clsImpinjRFID calls. Instead of speaking LLRP to a reader, an ImpinjReader joins
' the ReaderField kept under its address; tags put into that field are reported on the antennas the
' applied settings enable (at once in Individual mode, on QueryTags in WaitForQuery mode).

Public Enum ReportMode
    Individual
    BatchAfterStop
    WaitForQuery
End Enum

Public Enum AutoStartMode
    None
    Immediate
End Enum

Public Enum AutoStopMode
    None
    Duration
End Enum

Public Enum SearchMode
    ReaderSelected = 0
    SingleTarget = 1
    DualTarget = 2
    TagFocus = 3
End Enum

Public Enum ReaderMode
    MaxThroughput = 0
    Hybrid = 1
    DenseReaderM4 = 2
    DenseReaderM8 = 3
    MaxMiller = 4
    AutoSetDenseReader = 1000
End Enum

Public Class OctaneSdkException
    Inherits Exception
    Public Sub New(sMsg As String)
        MyBase.New(sMsg)
    End Sub
End Class

Public Class ImpinjTimestamp
    Public Property LocalDateTime As DateTime
End Class

Public Class TagData
    Private m_sHex As String
    Public Sub New(sHex As String)
        m_sHex = sHex.ToUpper()
    End Sub
    ''' <summary>Hex words of four digits separated by spaces, as the SDK prints an EPC.</summary>
    Public Overrides Function ToString() As String
        Dim lWords As New List(Of String)
        For i As Integer = 0 To m_sHex.Length - 1 Step 4
            lWords.Add(m_sHex.Substring(i, Math.Min(4, m_sHex.Length - i)))
        Next
        Return String.Join(" ", lWords)
    End Function
End Class

Public Class Tag
    Public Property Epc As TagData
    Public Property AntennaPortNumber As UShort
    Public Property IsFirstSeenTimePresent As Boolean
    Public Property FirstSeenTime As ImpinjTimestamp
End Class

Public Class TagReport
    Implements IEnumerable(Of Tag)
    Public Property Tags As New List(Of Tag)
    Public Function GetEnumerator() As IEnumerator(Of Tag) Implements IEnumerable(Of Tag).GetEnumerator
        Return Tags.GetEnumerator()
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Tags.GetEnumerator()
    End Function
End Class

Public Class ReportConfig
    Public Property IncludeAntennaPortNumber As Boolean
    Public Property IncludeFirstSeenTime As Boolean
    Public Property Mode As ReportMode = ReportMode.Individual
End Class

Public Class AntennaConfig
    Public Property PortNumber As UShort
    Public Property IsEnabled As Boolean = True
    Public Property TxPowerInDbm As Double = 30
    Public Property RxSensitivityInDbm As Double = -80
    Public Property MaxTxPower As Boolean
    Public Property MaxRxSensitivity As Boolean
End Class

Public Class AntennaConfigGroup
    Private m_lAntennas As New List(Of AntennaConfig)
    Public Sub New()
        For i As UShort = 1 To 4
            m_lAntennas.Add(New AntennaConfig With {.PortNumber = i})
        Next
    End Sub
    Public Sub DisableAll()
        For Each a In m_lAntennas
            a.IsEnabled = False
        Next
    End Sub
    Public Function GetAntenna(port As UShort) As AntennaConfig
        Dim a = m_lAntennas.FirstOrDefault(Function(x) x.PortNumber = port)
        If a Is Nothing Then Throw New OctaneSdkException("Invalid antenna port number: " & port)
        Return a
    End Function
End Class

Public Class AutoStartConfig
    Public Property Mode As AutoStartMode
End Class

Public Class AutoStopConfig
    Public Property Mode As AutoStopMode
End Class

Public Class KeepaliveConfig
    Public Property Enabled As Boolean
    Public Property PeriodInMs As UInteger
    Public Property EnableLinkMonitorMode As Boolean
    Public Property LinkDownThreshold As UShort
End Class

Public Class Settings
    Public Property Report As New ReportConfig
    Public Property Antennas As New AntennaConfigGroup
    Public Property AutoStart As New AutoStartConfig
    Public Property AutoStop As New AutoStopConfig
    Public Property Keepalives As New KeepaliveConfig
    Public Property HoldReportsOnDisconnect As Boolean
    Public Property SearchMode As SearchMode
    Public Property ReaderMode As ReaderMode
    Public Property Session As UShort
End Class

''' <summary>
''' The RF field in front of one reader address: the tags a caller puts into it and whether the reader
''' answers at all.
''' </summary>
Public Class ReaderField
    Private Shared ReadOnly s_dFields As New Dictionary(Of String, ReaderField)
    Friend ReadOnly Readers As New List(Of ImpinjReader)
    Friend ReadOnly Pending As New List(Of Tag)
    Public Property Answering As Boolean = True

    Public Shared Function Open(sAddress As String) As ReaderField
        SyncLock s_dFields
            If Not s_dFields.ContainsKey(sAddress) Then s_dFields(sAddress) = New ReaderField
            Return s_dFields(sAddress)
        End SyncLock
    End Function

    Friend Shared Function Find(sAddress As String) As ReaderField
        SyncLock s_dFields
            Dim f As ReaderField = Nothing
            s_dFields.TryGetValue(sAddress, f)
            Return f
        End SyncLock
    End Function

    ''' <summary>A tag enters the field in front of an antenna.</summary>
    Public Sub AddTag(sEpcHex As String, iAntenna As Integer)
        Dim t As New Tag With {.Epc = New TagData(sEpcHex), .AntennaPortNumber = CUShort(iAntenna), .IsFirstSeenTimePresent = True,
                               .FirstSeenTime = New ImpinjTimestamp With {.LocalDateTime = DateTime.Now}}
        SyncLock Me
            Pending.Add(t)
        End SyncLock
        For Each r In Readers.ToArray()
            r.Inventory(False)
        Next
    End Sub

    ''' <summary>The reader stops answering: connected readers lose their link.</summary>
    Public Sub StopAnswering()
        Answering = False
        For Each r In Readers.ToArray()
            r.LoseLink()
        Next
    End Sub
End Class

Public Class ImpinjReader
    Public Delegate Sub TagsReportedHandler(sender As ImpinjReader, report As TagReport)
    Public Delegate Sub KeepaliveHandler(reader As ImpinjReader)
    Public Delegate Sub ConnectionLostHandler(reader As ImpinjReader)
    Public Event TagsReported As TagsReportedHandler
    ''' <summary>
    ''' Never raised in this stub, even with Keepalives.Enabled set. The SDK raises it for each
    ''' keepalive the reader sends.
    ''' </summary>
    Public Event KeepaliveReceived As KeepaliveHandler
    Public Event ConnectionLost As ConnectionLostHandler

    Private m_Field As ReaderField
    Private m_Settings As Settings = Nothing
    Public ReadOnly Property Address As String
    Public Property Name As String
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return m_Field IsNot Nothing
        End Get
    End Property

    Public Sub New(sAddress As String, sName As String)
        Address = sAddress
        Name = sName
    End Sub

    Public Sub Connect()
        Dim f As ReaderField = ReaderField.Find(Address)
        If f Is Nothing OrElse Not f.Answering Then Throw New OctaneSdkException("Error connecting to the reader (" & Address & "): connection timeout")
        SyncLock f
            f.Readers.Add(Me)
        End SyncLock
        m_Field = f
    End Sub

    Public Sub Disconnect()
        Dim f As ReaderField = m_Field
        If f Is Nothing Then Return
        SyncLock f
            f.Readers.Remove(Me)
        End SyncLock
        m_Field = Nothing
        m_Settings = Nothing
    End Sub

    Public Sub ResumeEventsAndReports()
        ' Only checks the link in this stub. The SDK asks the reader to send the events and
        ' reports it held while disconnected.
        CheckConnected()
    End Sub

    Public Function QueryDefaultSettings() As Settings
        CheckConnected()
        Return New Settings
    End Function

    Public Sub ApplyDefaultSettings()
        ApplySettings(New Settings With {.AutoStart = New AutoStartConfig With {.Mode = AutoStartMode.None}})
    End Sub

    Public Sub ApplySettings(s As Settings)
        CheckConnected()
        m_Settings = s
        Inventory(False)
    End Sub

    Public Sub QueryTags()
        CheckConnected()
        Inventory(True)
    End Sub

    Private Sub CheckConnected()
        If m_Field Is Nothing Then Throw New OctaneSdkException("Reader is not connected")
    End Sub

    ''' <summary>
    ''' Reports the field's tags seen on enabled antennas, once the reader runs (auto start) and, in
    ''' WaitForQuery mode, only when queried. The report is raised on a pool thread, as SDK events are.
    ''' </summary>
    Friend Sub Inventory(bQuery As Boolean)
        Dim f As ReaderField = m_Field, s As Settings = m_Settings
        If f Is Nothing OrElse s Is Nothing OrElse s.AutoStart.Mode <> AutoStartMode.Immediate Then Return
        ' Only WaitForQuery holds tags back here, so BatchAfterStop reports at once, like
        ' Individual. The SDK delivers a BatchAfterStop report only after the reader stops.
        If s.Report.Mode = ReportMode.WaitForQuery AndAlso Not bQuery Then Return
        Dim report As New TagReport
        SyncLock f
            For Each t In f.Pending.ToArray()
                If s.Antennas.GetAntenna(t.AntennaPortNumber).IsEnabled Then
                    report.Tags.Add(New Tag With {.Epc = t.Epc, .AntennaPortNumber = If(s.Report.IncludeAntennaPortNumber, t.AntennaPortNumber, 0US),
                                    .IsFirstSeenTimePresent = s.Report.IncludeFirstSeenTime, .FirstSeenTime = t.FirstSeenTime})
                    f.Pending.Remove(t)
                End If
            Next
        End SyncLock
        If report.Tags.Count > 0 Then Threading.ThreadPool.QueueUserWorkItem(Sub() RaiseEvent TagsReported(Me, report))
    End Sub

    Friend Sub LoseLink()
        Disconnect()
        Threading.ThreadPool.QueueUserWorkItem(Sub() RaiseEvent ConnectionLost(Me))
    End Sub
End Class
