' Stand-in for the Alien reader SDK (nsAlienRFID2), which is not served: only the members that
' RalvariaRFID's clsAlienRFID calls. Instead of a telnet session to a reader, a clsReader joins the
' AlienField kept under "ip:port" or "COMn"; tags put into that field on the antennas of the reader's
' AntennaSequence are handed out once by TagList, in the reader's text format.
Imports System.Globalization

Public Class ReaderInfo
    Public Property IPAddress As String
    Public Property TelnetPort As Integer
    Public Property Name As String
End Class

''' <summary>The field in front of one reader and the login it accepts.</summary>
Public Class AlienField
    Private Shared ReadOnly s_dFields As New Dictionary(Of String, AlienField)
    Friend ReadOnly Pending As New List(Of Tuple(Of String, Integer, Integer, DateTime))
    Public Property UserName As String = "alien"
    Public Property Password As String = "password"
    Public Property Answering As Boolean = True

    Public Shared Function Open(sKey As String) As AlienField
        SyncLock s_dFields
            If Not s_dFields.ContainsKey(sKey) Then s_dFields(sKey) = New AlienField
            Return s_dFields(sKey)
        End SyncLock
    End Function

    Friend Shared Function Find(sKey As String) As AlienField
        SyncLock s_dFields
            Dim f As AlienField = Nothing
            s_dFields.TryGetValue(sKey, f)
            Return f
        End SyncLock
    End Function

    ''' <summary>
    ''' Antenna iAntenna (0-based, as the reader counts) reads a tag with this signal strength, at dtSeen
    ''' (local time; now when left out).
    ''' </summary>
    Public Sub AddTag(sEpcHex As String, iAntenna As Integer, Optional iRssi As Integer = 0, Optional dtSeen As DateTime = Nothing)
        SyncLock Pending
            Pending.Add(Tuple.Create(sEpcHex, iAntenna, iRssi, If(dtSeen = Nothing, DateTime.Now, dtSeen)))
        End SyncLock
    End Sub
End Class

Public Class clsReader
    Implements IDisposable

    Private m_sKey As String
    Private m_Field As AlienField
    Private m_bLoggedIn As Boolean
    Private m_ReaderInfo As New ReaderInfo
    Public Property AcqG2Session As String = "1"
    Public Property AcqG2Target As String = "A"
    Public Property AntennaSequence As String = "0"
    Private ReadOnly m_dPower As New Dictionary(Of String, Integer)

    Public Sub New(bUseSerial As Boolean)
    End Sub

    Public Sub InitOnNetwork(sIP As String, iPort As Integer)
        m_sKey = sIP & ":" & iPort
        m_ReaderInfo.IPAddress = sIP
        m_ReaderInfo.TelnetPort = iPort
    End Sub

    Public Sub InitOnCom(iComPort As Integer)
        m_sKey = "COM" & iComPort
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return m_Field IsNot Nothing AndAlso m_Field.Answering
        End Get
    End Property

    Public Function Connect() As String
        Dim f As AlienField = AlienField.Find(m_sKey)
        If f Is Nothing OrElse Not f.Answering Then Return "Can't connect"
        m_Field = f
        Return "Connected to " & m_sKey
    End Function

    Public Function Login(sUser As String, sPassword As String) As Boolean
        m_bLoggedIn = m_Field IsNot Nothing AndAlso sUser = m_Field.UserName AndAlso sPassword = m_Field.Password
        Return m_bLoggedIn
    End Function

    Public Sub Disconnect()
        m_Field = Nothing
        m_bLoggedIn = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Disconnect()
    End Sub

    Public Sub SetAntennaPower(sAntenna As String, iPower As Integer)
        m_dPower(sAntenna) = iPower
    End Sub

    Public Property ReaderSettings As ReaderInfo
        Get
            Return m_ReaderInfo
        End Get
        Set(value As ReaderInfo)
            m_ReaderInfo = value
        End Set
    End Property

    ''' <summary>
    ''' "get TagList": one line per tag read on an antenna of the sequence since the last call, then the
    ''' tags are gone (persist time 0); "(No Tags)" when there are none. Times are UTC.
    ''' </summary>
    Public ReadOnly Property TagList As String
        Get
            If m_Field Is Nothing OrElse Not m_bLoggedIn Then Throw New InvalidOperationException("Not connected")
            Dim lAnt As String() = AntennaSequence.Split(","c)
            Dim lLines As New List(Of String)
            SyncLock m_Field.Pending
                For Each t In m_Field.Pending.ToArray()
                    If lAnt.Contains(t.Item2.ToString()) Then
                        Dim sSeen As String = t.Item4.ToUniversalTime().ToString("yyyy/MM/dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
                        lLines.Add("Tag:" & t.Item1 & ", Disc:" & sSeen & ", Last:" & sSeen & ", Count:1, Ant:" & t.Item2 & ", Proto:2, RSSI:" & t.Item3)
                        m_Field.Pending.Remove(t)
                    End If
                Next
            End SyncLock
            If lLines.Count = 0 Then Return "(No Tags)"
            Return String.Join(vbCrLf, lLines)
        End Get
    End Property
End Class
