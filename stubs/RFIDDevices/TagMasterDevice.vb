' Stand-in for a TagMaster XT-3 reader's web interface (the cgi routes 012's clsTagMaster calls,
' behind Basic authentication): the event log as XML, the personnel list (export.txt, bulk import,
' edit, delete), the gate (events.cgi Vend/Lower), log purge (tools.cgi) and settings forms.
Imports System.Globalization

Public Class TagMasterDevice
    Inherits HttpDevice

    Private ReadOnly m_oLock As New Object
    Private ReadOnly m_lLog As New List(Of String())
    ''' <summary>Personnel rows in export column order: cardid, serialno, lname, fname, effdate, expdate, company, floor, licplate, model, color, then the nine band flags.</summary>
    Private ReadOnly m_lPersons As New List(Of String())
    Public Property GateOpen As Boolean
    Public ReadOnly Property GateCommands As New List(Of String)
    Public ReadOnly Property SettingsRequests As New List(Of String)

    Public Sub New(sUser As String, sPassword As String)
        UserName = sUser
        Password = sPassword
    End Sub

    ''' <summary>The reader reads tag sTag at the gate and logs the event.</summary>
    Public Sub PresentTag(sTag As String, Optional bGranted As Boolean = True)
        SyncLock m_oLock
            m_lLog.Add({DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), sTag, If(bGranted, "Granted access", "Denied access")})
        End SyncLock
    End Sub

    Public Function Persons() As List(Of String())
        SyncLock m_oLock
            Return m_lPersons.Select(Function(p) CType(p.Clone(), String())).ToList()
        End SyncLock
    End Function

    Public Sub AddPerson(ParamArray fields() As String)
        SyncLock m_oLock
            m_lPersons.Add(fields)
        End SyncLock
    End Sub

    Public ReadOnly Property LogCount As Integer
        Get
            SyncLock m_oLock
                Return m_lLog.Count
            End SyncLock
        End Get
    End Property

    Protected Overrides Function Handle(sMethod As String, sPath As String, query As Specialized.NameValueCollection, sContentType As String, sBody As String) As String
        SyncLock m_oLock
            Select Case sPath
                Case ""
                    Return "<html><head><title>TagMaster XT-3</title></head><body>Reader web interface</body></html>"
                Case "cgi-bin/acts/pulldata.cgi"
                    If query("table") <> "log" Then Return "no such table: " & query("table")
                    Dim sb As New Text.StringBuilder("<?xml version=""1.0""?><pulldata>")
                    For Each e In m_lLog
                        sb.Append("<log><timestamp>" & e(0) & "</timestamp><ownertag>" & Security.SecurityElement.Escape(e(1)) & "</ownertag><etype>" & e(2) & "</etype></log>")
                    Next
                    Return sb.Append("</pulldata>").ToString()
                Case "cgi-bin/acts/export.txt"
                    If m_lPersons.Count = 0 Then Return "Sorry, the query didn't return any result."
                    Return String.Join(vbLf, m_lPersons.Select(Function(p) String.Join(vbTab, p.Select(Function(f) If(f = "", "NULL", f))))) & vbLf
                Case "cgi-bin/acts/personnel.cgi"
                    If query("action") = "importbulk" Then Return Import(MultipartFields(sContentType, sBody)("importfile"))
                    If query("action") = "Edit" Then Return Edit(query("target"), MultipartFields(sContentType, sBody))
                    Dim lForm = FormPairs(sBody)
                    If lForm.Any(Function(kv) kv.Key = "action" AndAlso kv.Value = "Delete Checked") Then
                        Dim lTargets = lForm.Where(Function(kv) kv.Key = "targ").Select(Function(kv) kv.Value).ToList()
                        m_lPersons.RemoveAll(Function(p) lTargets.Contains(p(0)))
                        Return "<html><body>Deleted " & lTargets.Count & " people.</body></html>"
                    End If
                    Return "<html><body>Personnel</body></html>"
                Case "cgi-bin/acts/events.cgi"
                    Dim sAction = FormPairs(sBody).FirstOrDefault(Function(kv) kv.Key = "actionA").Value
                    GateCommands.Add(sAction)
                    GateOpen = (sAction = "Vend")
                    Return "<html><body>Event: " & sAction & "</body></html>"
                Case "cgi-bin/acts/tools.cgi"
                    If MultipartFields(sContentType, sBody)("action") = "Purge Log Data Now" Then
                        m_lLog.Clear()
                        Return "<html><body>Successfully purged log data</body></html>"
                    End If
                    Return "<html><body>Tools</body></html>"
                Case "cgi-bin/genform.cgi"
                    ' The settings are only recorded here and change nothing in this stub's
                    ' behaviour, while the reader itself applies what the form sends.
                    SettingsRequests.Add(query.ToString())
                    Return "<html><body>Settings saved</body></html>"
            End Select
            Return "Error: no such page"
        End SyncLock
    End Function

    ''' <summary>Bulk import: tab-separated lines after a "#" header line, in export column order.</summary>
    Private Function Import(sFile As String) As String
        Dim iAdded As Integer = 0
        For Each sLine In sFile.Replace(vbCr, "").Split(ChrW(10))
            If sLine = "" OrElse sLine.StartsWith("#") Then Continue For
            Dim f = sLine.Split(ChrW(9))
            If f.Length <> 20 Then Return "Error inserting line: " & sLine
            m_lPersons.RemoveAll(Function(p) p(0) = f(0))
            m_lPersons.Add(f)
            iAdded += 1
        Next
        Return "<html><body>Successfully added " & iAdded & " people.</body></html>"
    End Function

    Private Function Edit(sTarget As String, d As Dictionary(Of String, String)) As String
        Dim p = m_lPersons.FirstOrDefault(Function(x) x(0) = sTarget)
        If p Is Nothing Then Return "<html><body>Error: no person with card " & sTarget & "</body></html>"
        Dim asNames() As String = {"cardid", "serialno", "lname", "fname", "effdate", "expdate", "company", "floor", "licplate", "model", "color"}
        For i As Integer = 0 To asNames.Length - 1
            If d.ContainsKey(asNames(i)) Then p(i) = d(asNames(i))
        Next
        Dim asBands() As String = {"wkearly", "wkpeak", "wkeve", "satearly", "satpeak", "sateve", "sunearly", "sunpeak", "suneve"}
        For i As Integer = 0 To asBands.Length - 1
            p(11 + i) = If(d.ContainsKey(asBands(i)) AndAlso d(asBands(i)) = "on", "1", "0")
        Next
        Return "<html><body>Successfully saved</body></html>"
    End Function
End Class
