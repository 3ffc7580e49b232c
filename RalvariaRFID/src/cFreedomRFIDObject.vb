' Keeps a 131072-byte mirror of an RFID board's memory (baEmulate) and syncs it with the board
' over HTTP to its address and port: rbl and rbl4 GETs read the header and pages, wbl POSTs write
' them, and lck calls lock and unlock the board around most exchanges. UpdatePersonel compares the
' wanted badge list with the badges in the mirror and rewrites only the 128-byte pages that
' change, badge pages first and page 0 with the header last. Activities are pulled from the top of
' memory in one of two ways: old-version boards use a circular-buffer read marker, and newer
' boards use an activity count in the header followed by an erase. Pulled activities are parsed
' into clsRFIDTag objects and raised through TagsFound. At startup, CRC checks of the board header
' against the mirror decide whether to reload all memory, rewrite the badges or just download
' activities. After header rebuilds, badge writes, erases and marker moves, the mirror goes to the
' SaveMemoryEvent callback.
Imports System.Math
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Ralvaria.Encryption.XTeaCrypto
Imports Ralvaria.Models
Imports Ralvaria.Networking
Imports Ralvaria.Utilities

''' <summary>
''' Memory layout used throughout: a 16-byte header at offset 0, then badge slots of m_iBadgeLength
''' bytes from offset 16 upward, and activity slots of MaxBadgeSize + 5 bytes stacked downward from
''' byte 131071. The board is addressed as 1024 pages of 128 bytes, numbered 0 to 1023.
''' </summary>
Public Class cFreedomRFIDObject
    ''' <summary>
    ''' Outcome of CheckCRCBoardvsMemory. BAD means the board's own header fails its CRC, and
    ''' BAD_EMULATE means the mirror's header fails. BAD_BADGES means both pass but the badge CRC or
    ''' the badge count differ. UNKNOWN means no header could be read or parsed.
    ''' </summary>
    Private Enum CRC_RESULT
        GOOD
        BAD
        BAD_EMULATE
        BAD_BADGES
        UNKNOWN
    End Enum

    ''' <summary>
    ''' Result of DownloadAndDeleteAllActivities: FAILED when the download failed,
    ''' ACTIVITIES_DOWNLOADED when the download worked but the erase did not, and ACTIVITIES_DELETED
    ''' when both worked.
    ''' </summary>
    Public Enum DELETE_ACTIVITY_RESULT
        FAILED
        ACTIVITIES_DOWNLOADED
        ACTIVITIES_DELETED
    End Enum

#Region "Variables"
    ''' <summary>
    ''' Called with m_iRFIDReaderID, the whole mirror and the read marker (or -1 when m_bVersionOld
    ''' is False), so the owner can persist the board memory.
    ''' </summary>
    Private SaveMemoryEventCallback As SaveMemoryEvent = Nothing

    ''' <summary>
    ''' Raised once per successful download, carrying every record that parsed and was not dated
    ''' more than an hour ahead. It is not raised when no record qualifies.
    ''' </summary>
    Public Event TagsFound(lra As List(Of clsRFIDTag))

    ''' <summary>
    ''' Size of the board memory and of baEmulate; divided by the 128-byte page size it gives the
    ''' 1024 pages addressed as 0 to 1023.
    ''' </summary>
    Public Const TotalBytes As Integer = 131072
    ''' <summary>
    ''' FreedomHeader reads fields up to byte 15. ReadHeader returns 4 more bytes after these,
    ''' holding the live activity count.
    ''' </summary>
    Public Const HeaderLength As Integer = 16
    Public Const MinimumActivitySize As Integer = 16

    ''' <summary>
    ''' Carries a message and a level string; this class passes "Error" or "Info".
    ''' </summary>
    Public Event FreedomError(sMsg As String, sErrLevel As String)

    Public Const m_iPageSize As Integer = 128
    ''' <summary>
    ''' ReadPage and ReadManyPages copy board pages into this array. WritePage and WriteSinglePage
    ''' copy written pages into it once the board replies "Success".
    ''' </summary>
    Private baEmulate(TotalBytes - 1) As Byte
    Private m_sIPAddress As String
    Private m_iPort As Integer
    ''' <summary>
    ''' Key handed to EncryptDataString for relay commands, and for page writes while PingBoard
    ''' reports the board locked.
    ''' </summary>
    Private m_PK As String = ""
    ''' <summary>
    ''' Selects the old-board protocol: a 16-byte header without an activity count, circular-buffer
    ''' reading driven by m_iLastReadByte, and a real marker passed to the save callback.
    ''' </summary>
    Private m_bVersionOld As Boolean = False
    Private m_iRFIDReaderID As Integer = -1
    Private m_lAntennaInfo As List(Of RFIDAntenna) = Nothing
    ''' <summary>
    ''' Bytes per badge slot. It comes from header byte 0 when the mirror's CRC is good, and
    ''' otherwise stays 0 until UpdateBadgeLength or HandleBadEmulate sets it. A value of 0 makes
    ''' DownloadActivities return before reading activities.
    ''' </summary>
    Private m_iBadgeLength As Integer
    Private m_bOnlyKnownTags As Boolean
    ''' <summary>
    ''' Set by PingBoard from the board's ticks since boot. ParseRecentActivity dates tags against
    ''' it, so until a ping it holds the default Date value.
    ''' </summary>
    Private m_dtBoardLastRestartTime As Date
    ''' <summary>
    ''' Count of badge slots reserved when BuildHeader computes the activity capacity. It is
    ''' multiplied by m_iBadgeLength, so with 8-byte badges the default 10000 reserves 80000 bytes.
    ''' </summary>
    Private m_iBadgeAllocation As Integer = 10000 'Bytes
    ''' <summary>
    ''' Lock state last reported by PingBoard; LockBoard does not change it. When True, WritePage
    ''' and WriteSinglePage send pages encrypted under &amp;a instead of as plain hex under &amp;d.
    ''' </summary>
    Private m_bBoardLocked As Boolean
    ''' <summary>
    ''' Old boards only: start offset of the last activity slot taken from the circular buffer. A
    ''' value of 0 or -1 makes ReadCircularBuffer start at the top (131072). After an erase the
    ''' field is set to TotalBytes.
    ''' </summary>
    Private m_iLastReadByte As Integer = -1
#End Region

#Region "Functions"

    Private Sub RaiseFreedomMessage(sMsg As String, sErrLevel As String)
        RaiseEvent FreedomError(sMsg, sErrLevel)
    End Sub
    ''' <summary>
    ''' Copies exactly TotalBytes bytes from FreedomMemory, so Array.Copy throws if the array is
    ''' Nothing or shorter than 131072 bytes. If the copied header fails its CRC, a fresh header
    ''' with zero badges is written into the mirror and persisted. Otherwise the badge length is
    ''' taken from the header.
    ''' </summary>
    Public Sub New(ipAddress As String, port As Integer, pass As String, iReaderID As Integer, FreedomMemory() As Byte, sm As SaveMemoryEvent, iLastReadByte As Integer, lAntennaInfo As List(Of RFIDAntenna), bOnlyKnownTags As Boolean, iBadgeAllocation As Integer, bVersionOld As Boolean)
        m_sIPAddress = ipAddress
        m_iPort = port
        m_PK = pass
        m_bVersionOld = bVersionOld
        m_iRFIDReaderID = iReaderID
        ' Newer boards ignore iLastReadByte and keep the -1 default.
        If m_bVersionOld Then
            m_iLastReadByte = iLastReadByte
        End If
        m_lAntennaInfo = lAntennaInfo
        m_bOnlyKnownTags = bOnlyKnownTags
        m_iBadgeAllocation = iBadgeAllocation
        SaveMemoryEventCallback = sm
        Array.Copy(FreedomMemory, baEmulate, TotalBytes)
        Dim fh As New FreedomHeader(baEmulate, False)
        ' Offset 14 is where BuildHeader inserts the header CRC and where FreedomHeader reads Crc.
        If Not Ralvaria.Encryption.cCRC.CheckCRC(baEmulate, 14) Then
            fh.NumberOfBadges = 0
            fh.MaxBadgeSize = m_iBadgeLength
            Dim sErr As String = ""
            ' Zero badges at offset 16 give a zero-length badge range, so the badge CRC in bytes
            ' 12-13 is taken over an empty range.
            Dim baHd() As Byte = BuildHeader(baEmulate, 0, HeaderLength, sErr)
            If Not baHd Is Nothing Then
                Array.Copy(baHd, baEmulate, HeaderLength)
                If m_bVersionOld Then
                    SaveMemoryEventCallback.Invoke(m_iRFIDReaderID, baEmulate, m_iLastReadByte)
                Else
                    SaveMemoryEventCallback.Invoke(m_iRFIDReaderID, baEmulate, -1)
                End If
            Else
                Throw New Exception("Could not allocate header data for freedom board:" & sErr)
            End If
        Else
            m_iBadgeLength = fh.MaxBadgeSize
        End If
    End Sub

    ''' <summary>
    ''' Locks the board and reads and checks the header, unless the caller passes one in. It then
    ''' pulls activities by the old or new method, unlocks, parses the records into tags and raises
    ''' TagsFound. It returns True for an empty board or a zero badge length, as well as for a good
    ''' download. fh comes back filled when the header was read here.
    ''' </summary>
    Public Function DownloadActivities(ByRef fh As FreedomHeader, ByRef sErr As String) As Boolean
        Dim bResult As Boolean = False
        ' The board stays locked through the header read, the page reads and the erase, and is
        ' unlocked before parsing. Every early return below also unlocks.
        LockBoard(True)
        If fh Is Nothing Then
            Dim headerBytes() As Byte = Nothing
            If m_bVersionOld Then
                headerBytes = ReadHeaderOld(sErr)
            Else
                headerBytes = ReadHeader(sErr)
            End If
            If headerBytes Is Nothing OrElse headerBytes.Length = 0 Then
                sErr = "Could not get header from freedom board: " & m_sIPAddress
                bResult = False
            Else
                bResult = True
            End If
            ' A header that fails the CRC at offset 14 is treated as unreadable even when the GET
            ' itself succeeded.
            If Not Ralvaria.Encryption.cCRC.CheckCRC(headerBytes, 14) Then
                sErr = "Bad CRC freedom board: " & m_sIPAddress
                bResult = False
            End If
            If bResult Then
                If m_bVersionOld Then
                    fh = New FreedomHeader(headerBytes, False)
                Else
                    fh = New FreedomHeader(headerBytes, True)
                End If
                If fh Is Nothing Then
                    sErr = "Error Parsing Header from freedom board: " & m_sIPAddress
                    bResult = False
                End If
            End If
        End If
        If fh Is Nothing Then
            sErr = "Error Parsing Header from freedom board: " & m_sIPAddress
            LockBoard(False)
            Return False
        End If
        ' Checked before any activity read, because the slot size and tag parsing both depend on
        ' the badge length.
        If m_iBadgeLength = 0 Then
            sErr = "Invalid badge Length: " & m_sIPAddress
            LockBoard(False)
            Return True
        End If
        ' Old boards keep the activity capacity in bytes 1-4, and the area is scanned as a ring.
        ' Newer boards report the current count. Either number is bounds-checked with
        ' ActivityAreaFits before pages are read.
        Dim iHeaderActivities As Integer = If(m_bVersionOld, fh.TotalAvailableActivities, fh.CurrentNumberOfActivities)
        If Not ActivityAreaFits(iHeaderActivities, fh.MaxBadgeSize + 5) Then
            sErr = "Invalid activity count in header from freedom board: " & m_sIPAddress
            LockBoard(False)
            Return False
        End If
        Dim lba As List(Of Byte()) = Nothing
        If m_bVersionOld Then
            If fh.TotalAvailableActivities = 0 Then
                LockBoard(False)
                sErr = "No Activities on the board. Waiting for update personel."
                Return True
            End If
            lba = New List(Of Byte())
            ' Keeping the old marker lets the mirror be persisted only when ReadCircularBuffer
            ' actually moved it.
            Dim _lastByteRead As Integer = m_iLastReadByte
            bResult = ReadCircularBuffer(fh, sErr, lba)
            If bResult And m_iLastReadByte <> _lastByteRead Then
                SaveMemoryEventCallback.Invoke(m_iRFIDReaderID, baEmulate, m_iLastReadByte)
            End If
            LockBoard(False)
        Else
            ' A count of -1 from a failed parse of bytes 16-19 also lands here and is reported as
            ' an empty board.
            If fh.CurrentNumberOfActivities <= 0 Then
                LockBoard(False)
                sErr = "No Activities on the board. Waiting for update personel."
                Return True
            End If
            Dim iActivityPages As Integer = 0
            ' Reads the pages holding the activities, from page 1023 downward, into the mirror.
            ' The erase runs only after a complete read, so a failed read leaves the board's
            ' activities in place.
            bResult = ReadActivityPages(fh, sErr, iActivityPages)
            If bResult Then
                ' Nuke the Activities by Writing to the last page
                bResult = NukeActivities(iActivityPages, sErr)
                If Not bResult Then
                    RaiseFreedomMessage("Error Nuking Activity- " & sErr, "Error")
                End If
            End If
            LockBoard(False)
            ' Runs after unlocking because it reads only the mirror filled by ReadActivityPages.
            ' If that read failed, the bytes it returns go into the error report below.
            lba = GetActivitiesFromEmulate(fh, sErr)
        End If
        If bResult And Not lba Is Nothing Then
            Dim lra As New List(Of clsRFIDTag)
            For Each ba As Byte() In lba
                Dim ra As clsRFIDTag = Nothing
                Try
                    ' A malformed record is reported with its hex bytes and skipped, so the rest
                    ' of the batch still reaches TagsFound.
                    ra = ParseRecentActivity(ba)
                    If Not ra Is Nothing Then
                        lra.Add(ra)
                    End If
                Catch ex As Exception
                    RaiseFreedomMessage("Error Parsing Recent Activity- " & ex.Message & vbCrLf & "Data- " & modByteFunctions.ByteArrayToHexString(ba, True, -1, -1), "Error")
                End Try
            Next
            If Not lra Is Nothing AndAlso lra.Count > 0 Then
                RaiseEvent TagsFound(lra)
                RaiseFreedomMessage("Downloaded and processed " & lra.Count & " activities from freedom board.", "Info")
            End If
        Else
            sErr = "Failed to parse circular buffer from Freedom Board:" + vbCrLf + sErr
            ' On failure, any records already pulled are dumped into the Error message.
            If lba.Count > 0 Then
                Dim sActivities As String = ""
                For Each tmpba As Byte() In lba
                    sActivities &= modByteFunctions.ByteArrayToString(tmpba, 0, -1) & vbCrLf
                Next
                RaiseFreedomMessage(sErr & vbCrLf + "Downloaded " & CStr(lba.Count) & " Activities: " & vbCrLf & sActivities, "Error")
            Else
                RaiseFreedomMessage(sErr, "Error")
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Runs DownloadActivities and then, only if it returned True with a header, erases the
    ''' activity area through NukeActivitiesWithEmulate and persists the mirror. Whether the erase
    ''' worked decides between ACTIVITIES_DELETED and ACTIVITIES_DOWNLOADED.
    ''' </summary>
    Public Function DownloadAndDeleteAllActivities(ByRef sErr As String) As DELETE_ACTIVITY_RESULT
        Dim fh As FreedomHeader = Nothing
        Dim bResult As Boolean = False
        bResult = DownloadActivities(fh, sErr)
        Dim dar As DELETE_ACTIVITY_RESULT
        If bResult AndAlso Not fh Is Nothing Then 'successfully downloaded ALL Activities
            If LockBoard(True) Then 'Nuke the Activities by Writing to the last page
                bResult = NukeActivitiesWithEmulate(fh, sErr)
                LockBoard(False)
            Else
                bResult = False
                sErr = "Failed to Lock Board"
            End If
            If bResult Then
                If m_bVersionOld Then
                    ' Moving the marker to the top makes the next circular read start at byte
                    ' 131072, matching the erased buffer.
                    m_iLastReadByte = TotalBytes
                End If
                dar = DELETE_ACTIVITY_RESULT.ACTIVITIES_DELETED
            Else
                sErr = "Failed to Nuke activities: " & sErr
                dar = DELETE_ACTIVITY_RESULT.ACTIVITIES_DOWNLOADED
            End If
            If m_bVersionOld Then
                SaveMemoryEventCallback.Invoke(m_iRFIDReaderID, baEmulate, m_iLastReadByte)
            Else
                SaveMemoryEventCallback.Invoke(m_iRFIDReaderID, baEmulate, -1)
            End If
        Else
            sErr = "Failed to Download Activities: " & sErr
            dar = DELETE_ACTIVITY_RESULT.FAILED
        End If
        Return dar
    End Function

    ''' <summary>
    ''' Startup sync driven by CheckCRCBoardvsMemory. BAD_EMULATE reloads all memory and then
    ''' downloads activities; GOOD downloads activities. BAD_BADGES downloads activities and then
    ''' rewrites all badges; BAD only rewrites badges. UNKNOWN does nothing and returns False. The
    ''' result is that of the last step run, and because sErr is ByVal, no error text reaches the
    ''' caller.
    ''' </summary>
    Public Function InitialMemoryCheck(Optional ByVal sErr As String = "") As Boolean
        Dim bResult As Boolean = False
        Dim fh As FreedomHeader = Nothing
        Dim cr As CRC_RESULT = CheckCRCBoardvsMemory(fh, sErr)
        ' fh is still Nothing after BAD_EMULATE, so DownloadActivities reads the header itself,
        ' after the mirror has been refreshed.
        If cr = CRC_RESULT.BAD_EMULATE Then
            bResult = HandleBadEmulate(sErr)
        End If
        If cr <> CRC_RESULT.BAD AndAlso cr <> CRC_RESULT.UNKNOWN Then
            bResult = DownloadActivities(fh, sErr)
        End If
        If cr = CRC_RESULT.BAD OrElse cr = CRC_RESULT.BAD_BADGES Then
            ' Passing Nothing makes WriteAllBadgesAndHeader take the badges from the mirror,
            ' pushing the mirror's badge list onto the board.
            bResult = WriteAllBadgesAndHeader(Nothing, sErr)
        End If
        Return bResult
    End Function


    ''' <summary>
    ''' Brings the board's badge list in line with lsBadges, hex strings of 2 × badge length digits
    ''' each, by rewriting only the pages whose slots change. The caller's list is changed in place:
    ''' empty entries and badges already present are removed, leaving only the badges that were
    ''' added.
    ''' </summary>
    Public Function UpdatePersonel(ByVal lsBadges As List(Of String), ByRef sErr As String, ByVal iBadgeLength As Integer) As Boolean
        Dim bResult As Boolean = True
        Dim pageNums As New List(Of Integer)
        If lsBadges.Count > 0 Then
            ' When the length changes this may erase all activities and rewrite every badge. An
            ' empty list skips the length check.
            bResult = UpdateBadgeLength(iBadgeLength, lsBadges, sErr)
        End If
        If bResult Then
            ' Hex string of m_iBadgeLength zero bytes that marks an empty slot. Removed badges are
            ' overwritten with it, and AddBadgesToList reuses such slots.
            Dim sEBadge As String = ""
            For i As Integer = 0 To m_iBadgeLength - 1
                sEBadge &= "00"
            Next
            Dim lsRemove As New List(Of String)
            Dim bFound As Boolean = False
            Dim fh As FreedomHeader = Nothing
            Dim res As CRC_RESULT = CheckCRCBoardvsMemory(fh, sErr)
            ' When board and mirror disagree, every badge is rewritten from lsBadges and the
            ' function returns. UNKNOWN falls through to the comparison below.
            If res <> CRC_RESULT.GOOD AndAlso res <> CRC_RESULT.UNKNOWN Then
                RaiseFreedomMessage("CRC was bad: Reprogramming Freedom Board: " & m_sIPAddress, "Error")
                bResult = WriteAllBadgesAndHeader(lsBadges, sErr)
                Return bResult
            End If
            If Not baEmulate Is Nothing AndAlso baEmulate.Length > 0 Then
                Dim fhemu As New FreedomHeader(baEmulate, False)
                Dim lsBadgesEmu As List(Of String) = ReadBadges(baEmulate, fhemu.NumberOfBadges, sErr)
                ' Walks the mirror's badges from the end. For each, the new list is searched from
                ' its end: empty entries are dropped and the first match is consumed. A badge
                ' listed twice in lsBadges is therefore matched once, and its second copy is
                ' added.
                For iemu As Integer = lsBadgesEmu.Count - 1 To 0 Step -1
                    Dim bstrEmu As String = lsBadgesEmu(iemu)
                    If lsBadges.Count > 0 Then
                        For inew As Integer = lsBadges.Count - 1 To 0 Step -1
                            Dim bstrNew As String = lsBadges(inew)
                            If String.IsNullOrEmpty(bstrNew) Then
                                lsBadges.RemoveAt(inew)
                                Continue For
                            End If
                            If bstrEmu = bstrNew Then
                                bFound = True
                                lsBadges.RemoveAt(inew)
                                Exit For
                            Else
                                bFound = False
                            End If
                        Next
                    Else
                        bFound = False
                    End If
                    ' Mirror badges with no match that are not already empty are queued for
                    ' removal.
                    If Not bFound Then
                        If bstrEmu <> sEBadge Then
                            lsRemove.Add(bstrEmu)
                        End If
                    End If
                Next
                Dim removePage As Integer = -1
                If lsRemove.Count > 0 Then
                    For Each s As String In lsRemove
                        ' Each removal blanks the slot in lsBadgesEmu and returns the page holding
                        ' the slot's first byte, which is queued for rewriting.
                        removePage = FindAndRemoveBadges(lsBadgesEmu, s, sEBadge, sErr)
                        If Not (pageNums.Contains(removePage)) Then
                            pageNums.Add(removePage)
                        End If
                    Next
                End If
                If lsBadges.Count > 0 Then
                    Dim bFirstAdd As Boolean = True
                    For Each s As String In lsBadges
                        Dim ibadge As Integer = -1
                        ' New badges fill empty slots first. Once one has to be appended, no empty
                        ' slot is left, so later badges are appended without scanning.
                        If bFirstAdd Then
                            ibadge = AddBadgesToList(lsBadgesEmu, s, sEBadge, sErr)
                        End If
                        If ibadge = -1 Then
                            lsBadgesEmu.Add(s)
                            ibadge = lsBadgesEmu.Count - 1
                            bFirstAdd = False
                        End If
                        ' Finds the pages a slot touches; ipagetemp is the first page boundary at
                        ' or above the slot start. With 10-byte badges, slot 12 starts at 136 and
                        ' the boundary is 256; since 146 < 256, only page 1 is queued. Slot 11
                        ' starts at 126 and the boundary is 128; since 136 >= 128, pages 0 and 1
                        ' are queued.
                        Dim ibadgeloc As Integer = (ibadge * m_iBadgeLength) + HeaderLength
                        Dim ipagetemp As Integer = Math.Ceiling(CDbl(ibadgeloc / 128)) * 128
                        removePage = CInt((ipagetemp / 128))
                        If ibadgeloc + m_iBadgeLength >= ipagetemp Then ' This Badge crosses pages
                            If Not pageNums.Contains(removePage - 1) Then pageNums.Add(removePage - 1)
                            If Not pageNums.Contains(removePage) Then pageNums.Add(removePage)
                        Else
                            If Not pageNums.Contains(removePage - 1) Then pageNums.Add(removePage - 1)
                        End If
                    Next
                End If
                ' WriteBadgesAndHeader empties pageNums and writes page 0, with the new header and
                ' badge CRC, after the listed pages.
                If pageNums.Count > 0 Then
                    bResult = WriteBadgesAndHeader(lsBadgesEmu, pageNums, sErr)
                End If
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Rebuilds the header with the new allocation, which changes the activity capacity in bytes
    ''' 1-4. The header is written to the board and copied into the mirror only after the board
    ''' accepts it.
    ''' </summary>
    Public Sub UpdateBadgeAllocation(ByVal iBadgeAllocation As Integer)
        If m_iBadgeAllocation <> iBadgeAllocation Then
            m_iBadgeAllocation = iBadgeAllocation
            Dim sErr As String = ""
            Dim fh As FreedomHeader = New FreedomHeader(baEmulate, False)
            Dim ba() As Byte = BuildHeader(baEmulate, fh.NumberOfBadges, 0, sErr)
            If Not WriteHeader(ba, sErr) Then
                RaiseFreedomMessage("Failed to Update Badge Allocation", "Error")
                Exit Sub
            End If
            Array.Copy(ba, 0, baEmulate, 0, HeaderLength)
        End If
    End Sub

    ''' <summary>
    ''' Posts the header as hex under &amp;h to wbl, then sends an unlock. The result depends only
    ''' on "Success" appearing in the POST reply, not on the unlock.
    ''' </summary>
    Public Function WriteHeader(ByVal ba() As Byte, ByRef serr As String) As Boolean
        Dim bResult As Boolean = False
        Dim sResult As String = ""

        Dim sHex As String = modByteFunctions.ByteArrayToHexString(ba, False, -1, -1)
        sHex = "&h=" & sHex
        Dim ba4s() As Byte = System.Text.Encoding.ASCII.GetBytes(sHex)
        sResult = modHTTPFunctions.HttpPost(BuildURI("wbl"), ba4s, 10000)
        bResult = LockBoard(False)
        If sResult.Contains("Success") Then
            bResult = True
        Else
            serr = sResult
            bResult = False
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Newer boards answer rbl?h=0 with the header in hex followed by a num_act=N; suffix. The
    ''' result is 20 bytes: the 16 header bytes, then the count as 4 bytes from an 8-digit hex
    ''' string. For example, 300 gives "12C", padded to "0000012C". A reply without "Error" must
    ''' contain num_act, or Substring throws.
    ''' </summary>
    Public Function ReadHeader(ByRef sErr As String) As Byte()
        Dim sResult As String = ""
        Dim ba(HeaderLength + 3) As Byte
        sResult = modHTTPFunctions.HttpGet(BuildURI("rbl?h=0"), 10000, "", "", "")
        Dim bLockSuccess As Boolean = Not sResult.Contains("Error")
        If Not bLockSuccess Then
            sErr = "Failed to unlock board"
        End If
        If bLockSuccess Then
            Dim sNumActivities As String = sResult.Substring(sResult.IndexOf("num_act"))
            Dim bahead As Byte() = modByteFunctions.HexStringToByteArray(sResult.Replace(sNumActivities, ""))
            Dim shexAc As String = Hex(CInt(sNumActivities.Replace("num_act=", "").Replace(";", "")))
            While shexAc.Length < 8
                shexAc = "0" & shexAc
            End While
            Dim baAc As Byte() = modByteFunctions.HexStringToByteArray(shexAc)
            Array.Copy(bahead, ba, HeaderLength)
            Array.Copy(baAc, 0, ba, HeaderLength, 4)
            Return ba
        Else
            sErr = sResult
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Old boards answer the same request with the header only. Its first 16 bytes are returned, so
    ''' the reply must decode to at least 16 bytes or Array.Copy throws.
    ''' </summary>
    Public Function ReadHeaderOld(ByRef sErr As String) As Byte()
        Dim sResult As String = ""
        Dim ba(HeaderLength - 1) As Byte
        sResult = modHTTPFunctions.HttpGet(BuildURI("rbl?h=0"), 10000, "", "", "")
        Dim bLockSuccess As Boolean = Not sResult.Contains("Error")
        If Not bLockSuccess Then
            sErr = "Failed to unlock board"
        End If
        If bLockSuccess Then
            Array.Copy(modByteFunctions.HexStringToByteArray(sResult), ba, HeaderLength)
            Return ba
        Else
            sErr = sResult
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads page iPageNum (0-1023) with rbl?p= and copies the first 128 decoded bytes into the
    ''' mirror at iPageNum × 128; page 1023 fills bytes 130944-131071. Returns False with sErr set
    ''' on an empty reply, an Error reply, short data or an out-of-range page.
    ''' </summary>
    Public Function ReadPage(ByVal iPageNum As Integer, ByRef sErr As String) As Boolean
        Dim sResult As String = ""
        Dim ba(m_iPageSize - 1) As Byte
        sResult = modHTTPFunctions.HttpGet(BuildURI("rbl?p=" & CStr(iPageNum)), 10000, "", "", "")
        If String.IsNullOrEmpty(sResult) Then
            sErr = "Could Not Read Page " & iPageNum
        Else
            If Not sResult.Contains("Error") Then
                ba = modByteFunctions.HexStringToByteArray(sResult)

                ' CLng keeps the bounds product from overflowing Int32 for very large page
                ' numbers.
                If Not ba Is Nothing AndAlso ba.Length >= m_iPageSize AndAlso iPageNum >= 0 AndAlso (CLng(iPageNum) + 1) * m_iPageSize <= baEmulate.Length Then
                    Dim iStart As Integer = iPageNum * m_iPageSize
                    Dim iEnd As Integer = iStart + m_iPageSize - 1
                    Dim baIndex As Integer = 0
                    For i As Integer = iStart To iEnd
                        baEmulate(i) = ba(baIndex)
                        baIndex += 1
                    Next
                    Return True
                Else
                    sErr = "Could not convert result to byte array"
                End If
            Else
                sErr = sResult
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads pages in blocks of four with rbl4, then the leftover pages one at a time. For example,
    ''' 10 pages from page 0 take two rbl4 requests (pages 0-7) and two rbl requests (pages 8 and
    ''' 9). HandleBadEmulate uses it to fetch all 1024 pages in 256 requests.
    ''' </summary>
    Public Function ReadManyPages(iStartPageNum As Integer, iNumberOfPages As Integer, ByRef sErr As String) As Boolean
        Dim sResult As String = ""
        Dim ba(m_iPageSize * 4 - 1) As Byte
        Dim iQuotient As Integer = iNumberOfPages \ 4 'Divide by 4 (how many "rbl4s" we need to perform)
        Dim iRemainder As Integer = iNumberOfPages Mod 4 'Get the remainder
        Dim i As Integer = 0

        While (i < (iQuotient * 4))
            Dim iPageNum As Integer = iStartPageNum + i
            sResult = modHTTPFunctions.HttpGet(BuildURI("rbl4?p=" & CStr(iPageNum)), 10000, "", "", "")
            If String.IsNullOrEmpty(sResult) Then
                sErr = "Could Not Read Page " & iPageNum & " through " & CStr(iPageNum + 3)
                Return False
            Else
                If Not sResult.Contains("Error") Then
                    ba = modByteFunctions.HexStringToByteArray(sResult)

                    If Not ba Is Nothing AndAlso ba.Length >= m_iPageSize * 4 AndAlso iPageNum >= 0 AndAlso (CLng(iPageNum) + 4) * m_iPageSize <= baEmulate.Length Then
                        Dim iStart As Integer = iPageNum * m_iPageSize
                        Dim iEnd As Integer = iStart + m_iPageSize * 4 - 1
                        Dim baIndex As Integer = 0
                        For j As Integer = iStart To iEnd
                            baEmulate(j) = ba(baIndex)
                            baIndex += 1
                        Next
                    Else
                        sErr = "Could not convert result to byte array. Page: " & iPageNum
                        Return False
                    End If
                Else
                    sErr = sResult
                    Return False
                End If
            End If

            i += 4
        End While

        iStartPageNum = i
        i = 0
        Dim ba2(m_iPageSize - 1) As Byte
        While (i < iRemainder)
            Dim iPageNum As Integer = iStartPageNum + i
            sResult = modHTTPFunctions.HttpGet(BuildURI("rbl?p=" & CStr(iPageNum)), 10000, "", "", "")
            ' An empty reply in this loop only sets sErr and moves on to the next page.
            If String.IsNullOrEmpty(sResult) Then
                sErr = "Could Not Read Page " & iPageNum
            Else
                If Not sResult.Contains("Error") Then
                    ba2 = modByteFunctions.HexStringToByteArray(sResult)

                    If Not ba2 Is Nothing AndAlso ba2.Length >= m_iPageSize AndAlso iPageNum >= 0 AndAlso (CLng(iPageNum) + 1) * m_iPageSize <= baEmulate.Length Then
                        Dim iStart As Integer = iPageNum * m_iPageSize
                        Dim iEnd As Integer = iStart + m_iPageSize - 1
                        Dim baIndex As Integer = 0
                        For j As Integer = iStart To iEnd
                            baEmulate(j) = ba2(baIndex)
                            baIndex += 1
                        Next
                    Else
                        sErr = "Could not convert result to byte array. Page: " & iPageNum
                        Return False
                    End If
                Else
                    sErr = sResult
                    Return False
                End If
            End If

            i += 1
        End While

        Return True
    End Function

    ''' <summary>
    ''' Clears the activity memory above the badge area. The page written is Ceiling(last badge byte
    ''' / 128): its bytes up to the local offset of that byte are kept from the mirror, and the rest
    ''' become 0xFF. Every second page from the next page up to 1022 is then listed under &amp;e in
    ''' one wbl POST, and the result returned is that POST's.
    ''' </summary>
    Public Function NukeActivitiesWithEmulate(ByVal fh As FreedomHeader, ByRef sErr As String) As Boolean
        Dim bResult As Boolean = False
        Dim iHinEnding As Integer = (fh.NumberOfBadges * m_iBadgeLength) + HeaderLength - 1
        Dim iPageNum As Integer = Math.Ceiling(CDbl(iHinEnding / 128))
        ' Example with 10 badges of 8 bytes: the last badge byte is 95, the page is Ceiling(0.74)
        ' = 1, and the local byte is 95 − 128 = −33. So all of page 1 becomes 0xFF, and &e lists
        ' pages 2, 4, … 1022.
        Dim iPageLocalByte As Integer = iHinEnding - (iPageNum * m_iPageSize)
        Dim baPage(m_iPageSize - 1) As Byte
        For i As Integer = 0 To 127
            If iPageLocalByte >= i Then
                baPage(i) = baEmulate((iPageNum * m_iPageSize) + i)
            Else
                baPage(i) = &HFF
            End If
        Next
        Dim sResult As String = ""
        Dim startingPage As Integer = iPageNum + 1
        bResult = WriteSinglePage(iPageNum, baPage, sErr)
        Dim e As String = ""
        For i As Integer = startingPage To 1023 Step 2
            e &= "&e=" & i
        Next
        Dim ba4s() As Byte = System.Text.Encoding.ASCII.GetBytes(e)
        sResult = modHTTPFunctions.HttpPost(BuildURI("wbl"), ba4s, 20000)
        bResult = sResult.Contains("Success")
        If Not bResult Then
            sErr = sResult
        Else
            ' The mirror treats the &e request as clearing every page from startingPage to the end
            ' of memory, not only the listed even pages.
            For i As Integer = startingPage * m_iPageSize To 131071
                baEmulate(i) = &HFF
            Next
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Newer boards only: posts &amp;r=1 plus one &amp;e entry for every two activity pages,
    ''' counting down from 1022; 3 pages give entries 1022 and 1020. The mirror is not touched. sErr
    ''' is ByVal, so the caller's error text is not updated here.
    ''' </summary>
    Public Function NukeActivities(ByVal iPagesToNuke As Integer, ByVal sErr As String) As Boolean
        Dim bResult As Boolean = False
        Dim iIndex As Integer = 1022
        'Max 62 e indexes in single post
        'write page 1023 (x1)
        'write even pages (1022, 1020, ...) until all activities are cleared
        Dim sBadgeNull As String = "&r=1"
        While iPagesToNuke > 0	'(62x2 = full 128 byte page)
            sBadgeNull &= "&e=" & CStr(iIndex)
            iPagesToNuke -= 2
            iIndex -= 2
        End While
        Dim ba4s() As Byte = System.Text.Encoding.ASCII.GetBytes(sBadgeNull)
        Dim postResult As String = modHTTPFunctions.HttpPost(BuildURI("wbl"), ba4s, 20000)
        bResult = postResult.Contains("Success")
        Return bResult
    End Function


    ''' <summary>
    ''' XTea-encrypts under the hex form of the key, passing a length rounded up to a multiple of 8.
    ''' A whole extra 8 is added when the length is already aligned: 20 → 24, 16 → 24. Any exception
    ''' gives an empty string, which ActuateRelay checks for.
    ''' </summary>
    Public Function EncryptDataString(ByVal sData As String, ByVal sPrivateKey As String) As String
        Dim x As New XTea
        sPrivateKey = modByteFunctions.strAsHexString(sPrivateKey)
        Try
            sData = x.encrypt(sData, sPrivateKey, sData.Length + (8 - sData.Length Mod 8), True)
        Catch ex As Exception
            Return ""
        End Try

        Return sData

    End Function

    ''' <summary>
    ''' Input shorter than 4 characters throws from Substring, which sits outside the Try.
    ''' Decryption errors return an empty string.
    ''' </summary>
    Public Function Decrypt(ByVal sData As String, ByVal sPrivateKey As String) As String
        Dim x As New XTea
        ' This takes 4 bytes off the beginning to prevent watermarks.
        sData = sData.Substring(4)
        sPrivateKey = modByteFunctions.strAsHexString(sPrivateKey)
        Try
            sData = x.decrypt(sData, sPrivateKey, True)
        Catch ex As Exception
            Return ""
        End Try
        Return sData
    End Function

    ''' <summary>
    ''' ba is the whole memory image, not one page; bytes iPageNum × 128 through +127 are taken from
    ''' it. If ba ends before that range does, nothing is sent and True is returned, so a page
    ''' listed past the end of the padded image is skipped.
    ''' </summary>
    Public Function WritePage(ByVal iPageNum As Integer, ByVal ba() As Byte, ByRef sErr As String) As Boolean
        Dim bResult As Boolean = False
        Dim iStart As Integer = iPageNum * m_iPageSize
        Dim iEnd As Integer = iStart + m_iPageSize
        Dim baPage(m_iPageSize - 1) As Byte
        Dim baPageIndex As Integer = 0
        For i As Integer = iStart To iEnd - 1
            If ba.Length <= i Then
                Return True
            End If
            baPage(baPageIndex) = ba(i)
            baPageIndex += 1
        Next

        Dim sHex As String = modByteFunctions.ByteArrayToHexString(baPage, False, -1, -1)
        ' On a board PingBoard reported locked, the hex goes out encrypted under &a<page>;
        ' otherwise it goes out plain under &d<page>.
        If m_bBoardLocked Then
            sHex = "&a" & CStr(iPageNum) & "=" & EncryptDataString(sHex, m_PK)
        Else
            sHex = "&d" & CStr(iPageNum) & "=" & sHex
        End If
        Dim ba4s() As Byte = System.Text.Encoding.ASCII.GetBytes(sHex)

        Dim sResult As String = ""
        sResult = modHTTPFunctions.HttpPost(BuildURI("wbl"), ba4s, 10000)
        bResult = sResult.Contains("Success")
        If bResult Then
            iStart = iPageNum * m_iPageSize
            For i As Integer = iStart To iEnd - 1
                baEmulate(i) = ba(i)
            Next
        Else
            sErr = sResult
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Unlike WritePage, ba holds just the page, starting at index 0. Its first 128 bytes are sent,
    ''' and after a "Success" reply they are copied into the mirror at iPageNum × 128.
    ''' </summary>
    Public Function WriteSinglePage(ByVal iPageNum As Integer, ByVal ba() As Byte, ByRef sErr As String) As Boolean
        If ba.Length < m_iPageSize Then
            sErr = "Page to write is not the correct size.  Array must be at least 128 bytes."
            Return False
        End If
        Dim bResult As Boolean = False
        Dim baPage(m_iPageSize - 1) As Byte
        Array.Copy(ba, 0, baPage, 0, m_iPageSize)

        Dim sHex As String = modByteFunctions.ByteArrayToHexString(baPage, False, -1, -1)
        If m_bBoardLocked Then
            sHex = "&a" & CStr(iPageNum) & "=" & EncryptDataString(sHex, m_PK)
        Else
            sHex = "&d" & CStr(iPageNum) & "=" & sHex
        End If
        Dim ba4s() As Byte = System.Text.Encoding.ASCII.GetBytes(sHex)

        Dim sResult As String = modHTTPFunctions.HttpPost(BuildURI("wbl"), ba4s, 10000)
        bResult = sResult.Contains("Success")
        Dim iStart As Integer = iPageNum * m_iPageSize
        Dim iEnd As Integer = iStart + m_iPageSize
        If bResult Then
            iStart = iPageNum * m_iPageSize
            Dim baindex As Integer = 0
            While iStart < iEnd
                baEmulate(iStart) = ba(baindex)
                iStart += 1
                baindex += 1
            End While
        End If
        Return bResult
    End Function


    ''' <summary>
    ''' Sends several pages of the image ba in one wbl POST, each as plain hex under
    ''' &amp;d&lt;page&gt; regardless of the lock flag. The mirror receives the page bytes while the
    ''' request is built, and again after a "Success" reply. A page reaching past the end of ba
    ''' makes the method return True at once, with nothing posted.
    ''' </summary>
    Public Function WriteManyPages(ByVal liPageNums As List(Of Integer), ByVal ba() As Byte, ByRef sErr As String) As Boolean
        Dim bResult As Boolean = False
        Dim sCompleteString As String = ""
        For Each i As Integer In liPageNums
            Dim iStart As Integer = i * m_iPageSize
            Dim iEnd As Integer = iStart + m_iPageSize
            Dim baPage(m_iPageSize - 1) As Byte
            Dim baindex As Integer = 0
            While iStart < iEnd
                If ba.Length <= iStart Then
                    Return True
                End If
                baEmulate(iStart) = ba(iStart)
                baPage(baindex) = ba(iStart)
                baindex += 1
                iStart += 1
            End While
            Dim sHex As String = ""
            sHex = modByteFunctions.ByteArrayToHexString(baPage, False, -1, -1)
            sHex = "&d" & CStr(i) & "=" & sHex
            sCompleteString &= sHex
        Next
        Dim ba4s() As Byte = System.Text.Encoding.ASCII.GetBytes(sCompleteString)

        Dim sResult As String = modHTTPFunctions.HttpPost(BuildURI("wbl"), ba4s, 10000).ToString
        bResult = sResult.Contains("Success")
        If bResult Then
            For Each i As Integer In liPageNums
                Dim iStart As Integer = i * m_iPageSize
                Dim iEnd As Integer = iStart + m_iPageSize
                While iStart < iEnd
                    baEmulate(iStart) = ba(iStart)
                    iStart += 1
                End While
            Next
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Pings the board and returns current locked status on success
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PingBoard(Optional ByRef sErr As String = "") As Boolean
        ' The time reply must contain "Locked", with the ticks since boot and the board's epoch
        ' seconds as its last two space-separated tokens. A reply without "Locked" fails with the
        ' reply in sErr. True is returned when the last reply handled (the time POST, if one was
        ' sent) is non-empty; the lock state itself goes to m_bBoardLocked.
        Dim sResult As String = ""
        Dim sSecondsSinceEpoch As String = ""
        Dim sTicksSinceLastBoot As String = ""
        Dim secondsFromBoard As Integer = 0
        Try
            LockBoard(True)
            sResult = modHTTPFunctions.HttpGet(BuildURI("time"), 10000, "", "", "")
            LockBoard(False)
            If sResult.Contains("Locked") Then
                Dim arrResults() As String = sResult.Split(" ")
                If arrResults.Length > 1 Then
                    sSecondsSinceEpoch = arrResults(arrResults.Length - 1)
                    sTicksSinceLastBoot = arrResults(arrResults.Length - 2)
                End If
                Dim iTicksSinceLastBoot As Integer = -1
                If Not String.IsNullOrEmpty(sTicksSinceLastBoot) Then
                    If Not Integer.TryParse(sTicksSinceLastBoot, iTicksSinceLastBoot) Then
                        sErr = "Error parsing ticks since last restart"
                        Return False
                    Else
                        ' The bios returns 100 nanoseconds since last restart / convert to ms then to seconds
                        m_dtBoardLastRestartTime = Date.Now.AddSeconds(-1 * (iTicksSinceLastBoot / 10) / 1000)
                    End If
                End If
                If Not String.IsNullOrEmpty(sSecondsSinceEpoch) Then
                    If Not Integer.TryParse(sSecondsSinceEpoch, secondsFromBoard) Then
                        sErr = "Error parsing seconds from epoch"
                        Return False
                    Else
                        ' Seconds since 1970 by the local clock (Now), compared with the board's
                        ' value.
                        Dim iNowFromEpoch As Integer = CInt((Now - New DateTime(1970, 1, 1)).TotalSeconds)
                        Dim bSetTime As Boolean = False
                        ' The board clock is reset when it reports 0 or less, or differs by 5
                        ' seconds or more either way. A difference of 4 leaves it; −5 resets it.
                        If secondsFromBoard <= 0 Then
                            bSetTime = True
                        ElseIf secondsFromBoard > 0 Then
                            Dim times As Integer = secondsFromBoard - iNowFromEpoch
                            If times < 5 And times > -5 Then
                                bSetTime = False
                            Else
                                bSetTime = True
                            End If
                        End If
                        If bSetTime Then
                            ' The value posted is local epoch seconds minus ticks / 10, converted
                            ' to an Integer.
                            Dim iadjustedofset As Integer = iNowFromEpoch - (iTicksSinceLastBoot / 10)
                            Dim baTime() As Byte = System.Text.Encoding.ASCII.GetBytes("&t=" & iadjustedofset.ToString)
                            LockBoard(True)
                            sResult = modHTTPFunctions.HttpPost(BuildURI("time"), baTime, -1)
                            LockBoard(False)
                            If Not sResult.ToLower.Contains("lock") Then
                                sErr = sResult
                            End If
                        End If
                    End If
                End If
                ' A first token containing "not" means unlocked. The flag set here later chooses
                ' between encrypted and plain page writes.
                If arrResults(0).ToLower.Contains("not") Then
                    m_bBoardLocked = False
                Else
                    m_bBoardLocked = True
                End If
            Else
                sErr = sResult
                Return False
            End If
        Catch ex As Exception
            ex.ToString()
            sErr = ex.Message
            Return False
        End Try
        Return sResult.Length > 0

    End Function

    ''' <summary>
    ''' Actuates Freedom RFID Relay
    ''' </summary>
    ''' <param name="bOn"></param>
    ''' <param name="iAntennaPort">Antenna Port on the reader we want to actuate</param>
    ''' <param name="sErr"></param>
    ''' <param name="iSeconds">Duration in seconds, or -1 for a plain on/off command</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ActuateRelay(bOn As Boolean, iAntennaPort As Integer, ByRef sErr As String, iSeconds As Integer) As Boolean
        ' An iSeconds above -1 sends a timed command: sec1 for port 1, sec2 for any other port.
        ' Otherwise the command is on= or off= with the port number. The command is appended to a
        ' local nonce and the board's random number, as in "r=12345&random=678&sec1=5", then
        ' encrypted under m_PK and posted as auth=. Only the exact reply "True" counts as success.
        Dim bResult As Boolean = False
        Dim sURI As String = "relay_trigger"
        Dim sVal As String = ""
        Dim sRandomNumber As String = ""
        Dim sCmd As String = ""
        If iSeconds > -1 Then
            If iAntennaPort = 1 Then
                sCmd = "sec1=" & iSeconds.ToString()
            Else
                sCmd = "sec2=" & iSeconds.ToString
            End If
        Else
            sCmd = IIf(bOn, "on", "off") & "=" & iAntennaPort
        End If
        sVal = GetRandomNumberString(sErr, sRandomNumber)
        If String.IsNullOrEmpty(sVal) Then Return False
        sVal = sVal & "&" & sCmd
        sVal = EncryptDataString(sVal, m_PK)
        If sVal = "" Then
            Return False
        Else
            LockBoard(True)
            sVal = "auth=" & sVal
            sRandomNumber = modHTTPFunctions.HttpPost(BuildURI(sURI), System.Text.Encoding.ASCII.GetBytes(sVal), 10000)
            LockBoard(False)
            If sRandomNumber = "True" Then
                bResult = True
            Else
                ' A reply containing any character outside letters, digits, period, colon, comma,
                ' equals and space is reported as a key mismatch.
                If Regex.IsMatch(sRandomNumber, "[^a-z0-9A-Z.:,= ]") Then
                    sErr = "Decrypted data invalid - check encryption key"
                Else
                    sErr = sRandomNumber
                    bResult = False
                End If
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Takes effect on the next request, because BuildURI reads the field every time.
    ''' </summary>
    Public Sub UpdateIp(ByVal sIp As String)
        m_sIPAddress = sIp
    End Sub

    Public Sub UpdatePort(ByVal iPort As Integer)
        m_iPort = iPort
    End Sub

    ''' <summary>
    ''' Used from the next encrypted page write or relay command onward.
    ''' </summary>
    Public Sub UpdatePrivateKey(ByVal sPk As String)
        m_PK = sPk
    End Sub

    Public Sub UpdateOnlyKnownBadges(ByVal bOnlyKnownBadges As Boolean)
        m_bOnlyKnownTags = bOnlyKnownBadges
    End Sub

    Public Sub UpdateVersionOld(ByVal versionOld As Boolean)
        m_bVersionOld = versionOld
    End Sub

    Public Function GetVersionOld() As Boolean
        Return m_bVersionOld
    End Function

    ' Helpers to sign requests to freedom board

    Private Function GetRandomNumber(ByRef sErr As String) As Integer
        ' Returns the board's random number from a GET made while locked. A reply containing
        ' "Error" gives 0, and an exception gives -1. A non-numeric reply makes CInt throw to the
        ' caller, because the conversion sits outside the Try.
        Dim sResult As String = ""
        Dim sRandomNumber As String = -1
        Try
            LockBoard(True)
            sResult = modHTTPFunctions.HttpGet(BuildURI("random"), 10000, "", "", "")
            LockBoard(False)
            If (InStr(sResult, "Error") > 0) Then sRandomNumber = "0" Else sRandomNumber = sResult
        Catch ex As Exception
            sErr = ex.Message
            sRandomNumber = -1
        End Try
        Return CInt(sRandomNumber)
    End Function

    Private Function GetRandomNumberString(ByRef sErr As String, ByRef sResponse As String) As String
        ' Returns "" when the board's number is 0 or less, which ActuateRelay treats as failure.
        ' The nonce is four random bytes read as a UInt32, taken mod 2147483646, plus 1. That
        ' yields 1 to 2147483646, so CInt cannot overflow.
        Dim rand As RandomNumberGenerator = RandomNumberGenerator.Create()
        Dim iRandom As Integer = GetRandomNumber(sErr)
        If iRandom <= 0 Then Return ""
        Dim baRand(3) As Byte
        rand.GetBytes(baRand)
        Dim iNonce As Integer = CInt(BitConverter.ToUInt32(baRand, 0) Mod (Int32.MaxValue - 1)) + 1
        Return "r=" & iNonce.ToString() & "&random=" & iRandom
    End Function

    ''' <summary>
    ''' A zero length means there is no badge data to keep, so the new length is adopted directly.
    ''' Otherwise a change first needs all activities downloaded and erased, because activity slots
    ''' are badge length + 5 bytes. Only ACTIVITIES_DELETED leads to the new length and a full
    ''' rewrite, and the old length is restored if that rewrite fails.
    ''' </summary>
    Private Function UpdateBadgeLength(ByVal iBadgeLength As Integer, ByVal lsBadges As List(Of String), ByRef sErr As String) As Boolean
        Dim bResult As Boolean = True
        If m_iBadgeLength = 0 Then ' Empty Data, no need to download
            m_iBadgeLength = iBadgeLength
            Return True
        End If
        If Not m_iBadgeLength = iBadgeLength Then
            Dim dar As DELETE_ACTIVITY_RESULT = DownloadAndDeleteAllActivities(sErr)
            If Not dar = DELETE_ACTIVITY_RESULT.FAILED Then
                If dar = DELETE_ACTIVITY_RESULT.ACTIVITIES_DELETED Then
                    Dim iPrevBadgeLength As Integer = m_iBadgeLength
                    m_iBadgeLength = iBadgeLength
                    bResult = WriteAllBadgesAndHeader(lsBadges, sErr)
                    If Not bResult Then
                        m_iBadgeLength = iPrevBadgeLength
                        sErr = "Failed to Write badges and header after badge size change: " & sErr
                    End If
                End If
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Checks in a fixed order. No header gives UNKNOWN, a failing board header CRC gives BAD, and
    ''' a failing mirror header CRC gives BAD_EMULATE. A badge CRC or badge count that differs gives
    ''' BAD_BADGES; otherwise the result is GOOD. fh is filled only for BAD_BADGES and GOOD.
    ''' </summary>
    Private Function CheckCRCBoardvsMemory(ByRef fh As FreedomHeader, ByRef sErr As String) As CRC_RESULT
        Dim fhMem As New FreedomHeader(baEmulate, False)
        LockBoard(True) 'Check CRC Board vs Emulate
        Dim baHeader() As Byte
        If m_bVersionOld Then
            baHeader = ReadHeaderOld(sErr)
        Else
            baHeader = ReadHeader(sErr)
        End If
        LockBoard(False)
        If baHeader Is Nothing OrElse baHeader.Length = 0 Then
            Return CRC_RESULT.UNKNOWN
        Else
            If Not Ralvaria.Encryption.cCRC.CheckCRC(baHeader, 14) Then
                Return CRC_RESULT.BAD
            Else
                If Not Ralvaria.Encryption.cCRC.CheckCRC(baEmulate, 14) Then
                    Return CRC_RESULT.BAD_EMULATE
                Else
                    If m_bVersionOld Then
                        fh = New FreedomHeader(baHeader, False)
                    Else
                        fh = New FreedomHeader(baHeader, True)
                    End If
                    If fh Is Nothing Then
                        Return CRC_RESULT.UNKNOWN
                    End If
                    If Not fh.BadgeCrc = fhMem.BadgeCrc Or Not fh.NumberOfBadges = fhMem.NumberOfBadges Then
                        Return CRC_RESULT.BAD_BADGES
                    End If
                    Return CRC_RESULT.GOOD
                End If
            End If 'check crc board
        End If
    End Function

    ''' <summary>
    ''' Replaces the whole mirror from the board, retrying without limit or delay until all 1024
    ''' pages have been read. It then checks the last byte of each activity slot for 0xFF. More than
    ''' one empty slot leads to erasing all activities. Otherwise, on old boards, the marker moves
    ''' to the single empty slot found, if there is one.
    ''' </summary>
    Private Function HandleBadEmulate(ByRef sErr As String) As Boolean
        RaiseFreedomMessage("HandleBadEmulate Started: " & m_sIPAddress, "Error")
        Dim bResult As Boolean = False
        While Not bResult 'Make this attempt persistent
            LockBoard(True)
            bResult = ReadManyPages(0, 1024, sErr)
            LockBoard(False)
            If bResult Then
                Exit While
            Else
                RaiseFreedomMessage("Error On HandleBadEmulate: " & m_sIPAddress & vbCrLf & "Failed to download freedom memory. " & sErr, "Error")
            End If
        End While
        If bResult Then
            Dim fh As New FreedomHeader(baEmulate, False)
            m_iBadgeLength = fh.MaxBadgeSize
            Dim iBinsSizeTotal As Integer = m_iBadgeLength + 5
            If Not ActivityAreaFits(fh.TotalAvailableActivities, iBinsSizeTotal) Then
                sErr = "Invalid activity count in header from freedom board: " & m_sIPAddress
                Return False
            End If
            Dim baPageNums As New List(Of Integer)
            ' Steps down from byte 131071 by the slot size over TotalAvailableActivities slots, so
            ' each i is a slot's last byte. With 13-byte slots and 3 slots, it visits 131071,
            ' 131058 and 131045. baPageNums holds these byte offsets, not page numbers.
            For i As Integer = TotalBytes - 1 To TotalBytes - 1 - (fh.TotalAvailableActivities * iBinsSizeTotal - 1) + 1 Step -iBinsSizeTotal
                If baEmulate(i) = &HFF Then
                    baPageNums.Add(i)
                End If
            Next
            If baPageNums.Count > 1 Then
                bResult = LockBoard(True)  'Nuke activities with emulate
                If bResult Then
                    bResult = NukeActivitiesWithEmulate(fh, sErr)
                    LockBoard(False)
                Else
                    sErr = "Failed to Nuke Activities: " & sErr
                End If
                If m_bVersionOld Then
                    ' With the marker at the top, circular reading restarts from byte 131072. The
                    ' mirror is saved only if the erase worked.
                    m_iLastReadByte = TotalBytes
                    If bResult Then
                        SaveMemoryEventCallback.Invoke(m_iRFIDReaderID, baEmulate, m_iLastReadByte)
                    End If
                End If
            Else
                ' With every slot filled no slot ends in 0xFF, and the read marker stays.
                If m_bVersionOld AndAlso baPageNums.Count > 0 Then
                    m_iLastReadByte = baPageNums(0)
                End If
                Return True 'No Need to Nuke - If nothing else do not save emulate.
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Rewrites the header page and every page up to Floor((badges × length + 16) / 128). 20 badges
    ''' of 8 bytes end at 176, giving pages 0 and 1. 30 badges end at 256, giving pages 0-2, where
    ''' page 2 lies past the padded image and WritePage skips it.
    ''' </summary>
    Private Function WriteAllBadgesAndHeader(ByVal lsBadges As List(Of String), ByRef sErr As String) As Boolean
        Dim fh As New FreedomHeader(baEmulate, False)
        If lsBadges Is Nothing Then
            lsBadges = ReadBadges(baEmulate, fh.NumberOfBadges, sErr)
        End If
        Dim iTotalBytesUsedByBadges As Integer = (lsBadges.Count * m_iBadgeLength) + HeaderLength
        Dim HighestPage As Integer = Math.Floor(CDbl(iTotalBytesUsedByBadges / 128))
        Dim pagenums As New List(Of Integer)
        For i As Integer = 0 To HighestPage
            pagenums.Add(i)
        Next
        Return WriteBadgesAndHeader(lsBadges, pagenums, sErr)
    End Function

    ''' <summary>
    ''' Builds the image (header followed by badges) and pads it to whole pages. It writes the
    ''' listed pages other than 0 first and page 0 last, so the header with the new badge count and
    ''' CRC lands after the badges. On success it saves the mirror, and it empties the caller's page
    ''' list through ByRef.
    ''' </summary>
    Private Function WriteBadgesAndHeader(ByVal lsEmulatedBadges As List(Of String), ByRef liPagesChanged As List(Of Integer), Optional ByRef sErr As String = "") As Boolean
        Dim bResult As Boolean = False
        Dim bWriteSuccess As Boolean = False
        Dim bBadgeArray() As Byte = ConvertBadgesToByteArray(lsEmulatedBadges)
        If Not bBadgeArray Is Nothing Then
            Dim bHeaderArray() As Byte = BuildHeader(bBadgeArray, lsEmulatedBadges.Count, 0, sErr)
            Dim bWhateherArray(bBadgeArray.Length + bHeaderArray.Length - 1) As Byte
            Dim i As Integer = 0
            For j As Integer = 0 To bHeaderArray.Length - 1
                bWhateherArray(j) = bHeaderArray(j)
                i = j
            Next
            i += 1
            For j As Integer = 0 To bBadgeArray.Length - 1
                bWhateherArray(i) = bBadgeArray(j)
                i += 1
            Next
            If Not bWhateherArray.Length Mod m_iPageSize = 0 Then
                ' Pads up to the next multiple of 128: 16 + 31 × 8 = 264 becomes 264 + 128 − 8 =
                ' 384, while 256 is left as is.
                Dim inewsize As Integer = (bWhateherArray.Length + m_iPageSize) - (bWhateherArray.Length Mod m_iPageSize)
                ReDim Preserve bWhateherArray(inewsize - 1)
            End If
            LockBoard(True)
            For Each page As Integer In liPagesChanged
                If Not page = 0 Then
                    bWriteSuccess = WritePage(page, bWhateherArray, sErr)
                    If Not bWriteSuccess Then
                        sErr = "Failed to Write page " & page & vbCrLf & sErr
                        Return False
                    End If
                End If
            Next
            bWriteSuccess = WritePage(0, bWhateherArray, sErr)
            LockBoard(False)
            If bWriteSuccess Then
                If m_bVersionOld Then
                    SaveMemoryEventCallback.Invoke(m_iRFIDReaderID, baEmulate, m_iLastReadByte)
                Else
                    SaveMemoryEventCallback.Invoke(m_iRFIDReaderID, baEmulate, -1)
                End If
            End If
            liPagesChanged.Clear()
        Else
            sErr = "Failed to convert Badges to Byte Array"
            Return False
        End If
        Return bWriteSuccess
    End Function

    ''' <summary>
    ''' Blanks the first slot equal to sRemoveBadge and returns the page holding its first byte;
    ''' slot 14 of 8-byte badges starts at 128, so page 1. Returns -1 when the badge is absent.
    ''' </summary>
    Private Function FindAndRemoveBadges(ByVal lsEmulatedBadges As List(Of String), ByVal sRemoveBadge As String, ByVal sEmptyBadge As String, Optional ByRef sErr As String = "") As Integer
        Dim iPageNumber As Integer = -1
        For i As Integer = 0 To lsEmulatedBadges.Count - 1
            If lsEmulatedBadges(i) = sRemoveBadge Then
                lsEmulatedBadges(i) = sEmptyBadge
                iPageNumber = Math.Floor(CDbl(((i * m_iBadgeLength) + HeaderLength) / 128))
                Exit For
            End If
        Next
        Return iPageNumber
    End Function

    ''' <summary>
    ''' Puts sAddBadge into the first slot that is "" or the empty marker and returns that slot
    ''' index, not a page. Returns -1 when every slot is in use.
    ''' </summary>
    Private Function AddBadgesToList(ByVal lsEmulatedBadges As List(Of String), ByVal sAddBadge As String, ByVal sNullBadge As String, Optional ByRef sErr As String = "") As Integer
        Dim iPageNumber As Integer = -1
        For i As Integer = 0 To lsEmulatedBadges.Count - 1
            If lsEmulatedBadges(i) = "" Or lsEmulatedBadges(i) = sNullBadge Then
                lsEmulatedBadges(i) = sAddBadge
                Return i
            End If
        Next
        Return iPageNumber
    End Function
    ''' <summary>
    '''Read badges from the freedom board
    ''' </summary>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ReadBadges(ByVal ba() As Byte, ByVal iNumBadges As Integer, ByRef sErr As String) As List(Of String)
        ' Returns iNumBadges hex strings of m_iBadgeLength bytes each, starting at byte 16. An
        ' array shorter than one header plus one badge gives an empty list. A conversion error
        ' stops the read and keeps the badges read so far.
        Dim lsBadges As New List(Of String)
        Dim iHeaderLength As Integer = HeaderLength
        If Not ba Is Nothing AndAlso ba.Length >= iHeaderLength + m_iBadgeLength Then
            Dim profilestart As Integer = iHeaderLength
            While profilestart < iHeaderLength + (iNumBadges * m_iBadgeLength)
                Try
                    lsBadges.Add(modByteFunctions.ByteArrayToHexString(ba, False, m_iBadgeLength, profilestart))
                    profilestart += m_iBadgeLength
                Catch ex As Exception
                    sErr = ex.Message
                    RaiseFreedomMessage("Freedom Access List Download Failed: " & m_sIPAddress & ":" & m_iPort & "Failed to convert length from byte to Hex Number: " & ex.Message, "Error")
                    Exit While
                End Try
            End While
        End If
        Return lsBadges
    End Function

    ''' <summary>
    ''' Tag times are based on m_dtBoardLastRestartTime from PingBoard. A tag more than an hour
    ''' ahead of local time gives Nothing, which DownloadActivities skips. An invalid tag raises an
    ''' Error message but is still returned.
    ''' </summary>
    Private Function ParseRecentActivity(ByVal baThisActivity() As Byte) As clsRFIDTag
        Dim sErr As String = ""
        Dim ra As clsRFIDTag = New clsRFIDTag(baThisActivity, m_dtBoardLastRestartTime, m_iBadgeLength, sErr)
        If ra.TimeStamp > Date.Now.AddHours(1) Then
            Return Nothing
        Else
            If Not ra.bValid Then
                RaiseFreedomMessage(sErr, "Error")
            End If
            Return ra
        End If
    End Function

    ''' <summary>
    ''' Writes byte 0 as the badge length, bytes 1-4 as the activity capacity and bytes 5-8 as the
    ''' badge count (BitConverter, platform byte order). Bytes 12-13 get the CRC of iNumBadges ×
    ''' length bytes of ba, starting at iBadgesOffset; ba must hold that many bytes from the offset,
    ''' or Array.Copy throws. InsertCRC is given offset 14, where FreedomHeader reads Crc.
    ''' </summary>
    Private Function BuildHeader(ByVal ba() As Byte, ByVal iNumBadges As Integer, ByVal iBadgesOffset As Integer, ByRef sErr As String) As Byte()
        Dim baNumBadges() As Byte = BitConverter.GetBytes(iNumBadges)
        ' Convert.ToByte throws OverflowException for a badge length above 255.
        Dim baBadgeSize As Byte = Convert.ToByte(m_iBadgeLength)
        Dim length As Integer = iNumBadges * m_iBadgeLength
        Dim baProfiles(length - 1) As Byte
        Array.Copy(ba, iBadgesOffset, baProfiles, 0, length)
        Dim baResult(HeaderLength - 1) As Byte
        If Not baBadgeSize = Nothing Then
            baResult(0) = baBadgeSize
        End If
        ' Capacity = Floor((131072 − length × allocation − 16 − 256) / (length + 5)). With 8-byte
        ' badges and 10000 slots: (131072 − 80000 − 272) / 13 = 3907.7, so 3907.
        Dim baMaxBadgs() As Byte = BitConverter.GetBytes(CInt(Math.Floor(CDbl((TotalBytes - (m_iBadgeLength * m_iBadgeAllocation) - HeaderLength - 256) / (m_iBadgeLength + 5)))))
        Dim j As Integer
        If Not baMaxBadgs Is Nothing Then
            j = 1
            For i As Integer = 0 To baMaxBadgs.Length - 1
                baResult(j) = baMaxBadgs(i)
                j += 1
            Next
        End If
        If Not baNumBadges Is Nothing AndAlso baNumBadges.Length > 0 Then
            If baNumBadges.Length > 4 Then
                sErr = "Too many badge numbers for the freedom board to hold.  Please contact your administrator."
            End If
            j = 5
            For i As Integer = 0 To baNumBadges.Length - 1
                baResult(j) = baNumBadges(i)
                j += 1
            Next
        End If
        Array.Copy(Encryption.cCRC.ReturnCRC(baProfiles, length), 0, baResult, 12, 2)
        Encryption.cCRC.InsertCRC(baResult, 14)
        Return baResult
    End Function

    ''' <summary>
    ''' The hex strings are joined before decoding, so each must have exactly 2 × m_iBadgeLength
    ''' digits for the slots to line up with UpdatePersonel's page math.
    ''' </summary>
    Public Function ConvertBadgesToByteArray(lsBadges As List(Of String)) As Byte()
        Dim sHex As String = ""
        For i = 0 To lsBadges.Count - 1
            Dim sBadge As String = lsBadges(i)
            sHex &= sBadge
        Next
        Return modByteFunctions.HexStringToByteArray(sHex)
    End Function

    ''' <summary>
    ''' Trims the badge, then left-pads it with zeros or cuts it to iLength characters. "ABC" with 5
    ''' gives "00ABC"; "123456" with 4 gives "3456", or "1234" with bCutEnd. Any exception gives an
    ''' empty string.
    ''' </summary>
    Private Function FormatUserBadgeToSpecificLength(ByVal sBadge As String, ByVal iLength As Integer, Optional ByVal bCutEnd As Boolean = False) As String
        Dim result As String = ""
        Try
            sBadge = sBadge.Trim
            If sBadge.Length < iLength Then
                result = sBadge.PadLeft(iLength, "0")
            ElseIf sBadge.Length > iLength Then
                If bCutEnd Then 'cut the end
                    result = sBadge.Substring(0, iLength)
                Else 'cut the beginning
                    result = sBadge.Substring(sBadge.Length - iLength, iLength)
                End If

            Else
                result = sBadge
            End If
        Catch ex As Exception
            'Do Nothing

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Reads Ceiling(count × (MaxBadgeSize + 5) / 128) pages, from page 1023 downward. 20
    ''' activities of 13 bytes are 260 bytes, so pages 1023, 1022 and 1021 are read. iActivityPages
    ''' goes back for NukeActivities.
    ''' </summary>
    Private Function ReadActivityPages(ByVal fh As FreedomHeader, ByRef sErr As String, ByRef iActivityPages As Integer) As Boolean
        Dim iActivitySize As Integer = fh.MaxBadgeSize + 5
        Dim iActivityBytesTotal As Integer = fh.CurrentNumberOfActivities * iActivitySize
        iActivityPages = Math.Ceiling(CDbl(iActivityBytesTotal / 128))
        Dim iPage As Integer = 1023
        For i As Integer = 0 To iActivityPages - 1
            If Not ReadPage(iPage - i, sErr) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads the mirror only, so ReadActivityPages must have loaded these pages first. Record i
    ''' (counting from 1) starts at 131072 − size × i; with 13-byte records that is 131059, 131046
    ''' and so on.
    ''' </summary>
    Private Function GetActivitiesFromEmulate(ByVal fh As FreedomHeader, ByRef sErr As String) As List(Of Byte())
        Dim lba As New List(Of Byte())
        Dim iActivitySize As Integer = fh.MaxBadgeSize + 5
        Dim iActivityBytesTotal As Integer = fh.CurrentNumberOfActivities * iActivitySize
        Dim iQRTotalPages As Integer = Math.Ceiling(CDbl(iActivityBytesTotal / 128)) 'Pages holding activity QRs
        Dim baDataFrom As Integer = 131072 'TotalSize
        For i As Integer = 1 To fh.CurrentNumberOfActivities
            Dim thisBa(iActivitySize - 1) As Byte
            Dim iOffset As Integer = baDataFrom - (iActivitySize * i)
            For bad = 0 To iActivitySize - 1 'Badge Length + 5
                thisBa(bad) = baEmulate(iOffset + bad)
            Next
            lba.Add(thisBa) 'Store activity into List of Arrays of Bytes to be processed
        Next 'Activity For
        Return lba
    End Function

    ''' <summary>
    ''' Old boards: walks activity slots downward from the marker, reading each board page into the
    ''' mirror before taking slots from it. It stops at a slot whose first byte is 0xFF, or when it
    ''' comes back round to the slot where it started. The area is the top TotalAvailableActivities
    ''' × slot bytes, and walking below it wraps to page 1023. m_iLastReadByte ends at the start of
    ''' the last slot taken.
    ''' </summary>
    Private Function ReadCircularBuffer(ByVal fh As FreedomHeader, ByRef sErr As String, ByRef lba As List(Of Byte())) As Boolean
        Dim iActivitySize As Integer = fh.MaxBadgeSize + 5
        Dim iActivityBytesTotal As Integer = iActivitySize * fh.TotalAvailableActivities
        Dim iQRTotalPages As Integer = Math.Ceiling(CDbl(iActivityBytesTotal / 128)) 'Pages holding activity QRs
        Dim iHighestActivePage As Integer = -1
        ' Picks the page holding byte marker − 1. Marker 131059 gives page 1023, and marker
        ' 130944, a page start, gives page 1022. Without a marker the read starts at page 1023
        ' with the marker at 131072.
        If m_iLastReadByte > 0 Then
            If m_iLastReadByte Mod m_iPageSize > 0 Then
                iHighestActivePage = Math.Floor(CDbl(m_iLastReadByte / 128))
            Else
                iHighestActivePage = (CDbl(m_iLastReadByte) / 128) - 1
            End If
        Else
            iHighestActivePage = TotalBytes / m_iPageSize - 1
            m_iLastReadByte = TotalBytes
        End If

        Dim bFoundlba As Boolean = False
        ' Reaching a slot that starts at this starting marker again ends the read after a full
        ' lap.
        Dim iStopReadingAt As Integer = m_iLastReadByte - 1 'Start marker from where we left off
        Dim bFirstBinOfThisLoop As Boolean = True
        Dim bResetPageAndReadOnce As Boolean = False
        Dim iEmulatePageReadByte As Integer = 0
        While Not bFoundlba
            ' A marker below the activity area restarts the walk from the top.
            If m_iLastReadByte < (TotalBytes - iActivityBytesTotal) Then
                iHighestActivePage = TotalBytes \ m_iPageSize - 1
                m_iLastReadByte = TotalBytes
            End If
            If Not ReadPage(iHighestActivePage, sErr) Then
                RaiseFreedomMessage("Failed to read page " & iHighestActivePage & vbCrLf & sErr, "Error")
                Return False
            End If
            iEmulatePageReadByte = m_iLastReadByte
            iEmulatePageReadByte -= iActivitySize
            ' Takes the slots whose start lies past this page's first byte; a slot starting lower
            ' is taken after the next lower page is read. With 13-byte slots from 131072, page
            ' 1023 yields slots 131059 down to 130955 (9 slots), and the slot at 130942 waits for
            ' page 1022.
            While iEmulatePageReadByte > (iHighestActivePage * m_iPageSize)
                'Check if we've read into the non-circular buffer section (head reader)
                If (iEmulatePageReadByte) <= (TotalBytes - iActivityBytesTotal - 1) Then
                    iHighestActivePage = 1023
                    m_iLastReadByte = TotalBytes
                    bResetPageAndReadOnce = True
                    Exit While ' breaks out of the internal loop.
                End If
                If bFirstBinOfThisLoop = False AndAlso iStopReadingAt = (iEmulatePageReadByte - 1) Then
                    bFoundlba = True
                    Exit While ' breaks out of the internal loop.
                End If
                If bFirstBinOfThisLoop Then
                    bFirstBinOfThisLoop = False
                End If
                ' 0xFF at a slot's first byte marks the end of new activities.
                If baEmulate(iEmulatePageReadByte) = &HFF Then
                    bFoundlba = True
                    Exit While ' breaks out of the internal loop.
                End If
                Dim byThisActivity(iActivitySize - 1) As Byte
                Dim j As Integer = 0
                For i As Integer = iEmulatePageReadByte To iEmulatePageReadByte + iActivitySize - 1 'Badge Length + 5
                    byThisActivity(j) = baEmulate(i)
                    j += 1
                Next
                lba.Add(byThisActivity)
                m_iLastReadByte = iEmulatePageReadByte
                iEmulatePageReadByte -= iActivitySize
            End While
            ' After a wrap, the loop reads page 1023 again instead of moving down a page.
            If Not bResetPageAndReadOnce Then
                iHighestActivePage -= 1
            Else
                bResetPageAndReadOnce = False
            End If
        End While    'End While bFoundlba
        Return True
    End Function

    ''' <summary>
    ''' Sends lck?l=1 or lck?l=0 and returns True only for the exact reply "Success". Only
    ''' DownloadAndDeleteAllActivities and HandleBadEmulate act on the result.
    ''' </summary>
    Public Function LockBoard(ByVal bLock As Boolean) As Boolean
        Dim sIPath As String = "lck?l="
        sIPath &= IIf(bLock, "1", "0")

        Dim HTTPResults As String = ""
        HTTPResults = modHTTPFunctions.HttpGet(BuildURI(sIPath), 10000, "", "", "")
        Return HTTPResults = "Success"
    End Function

    ''' <summary>
    ''' Plain http to the current address and port.
    ''' </summary>
    Private Function BuildURI(ByVal sURI As String) As String
        Return "http://" & m_sIPAddress & ":" & m_iPort & "/" & sURI
    End Function

    ''' <summary>
    ''' True for a count of 0 or less. Otherwise the area must fit in the 131056 bytes after the
    ''' header, so 13-byte slots allow at most 10081. CLng keeps the product from overflowing Int32.
    ''' </summary>
    Private Function ActivityAreaFits(ByVal iActivities As Integer, ByVal iActivitySize As Integer) As Boolean
        Return iActivities <= 0 OrElse CLng(iActivities) * iActivitySize <= TotalBytes - HeaderLength
    End Function
#End Region

#Region "Classes"

    ''' <summary>
    ''' Parses a header image. Byte 0 is the badge length, bytes 1-4 the activity capacity and bytes
    ''' 5-8 the badge count, in BitConverter order as BuildHeader writes them. A nonzero byte 9 sets
    ''' Overflow. Bytes 12-13 become BadgeCrc and bytes 14-15 Crc, as hex. It needs 16 bytes, or 20
    ''' when bPullActivities is True.
    ''' </summary>
    Public Class FreedomHeader
        Public MaxBadgeSize As Integer
        Public TotalAvailableActivities As Integer
        Public NumberOfBadges As Integer
        Public Overflow As Boolean
        Public BadgeCrc As String
        Public Crc As String
        Public CurrentNumberOfActivities As Integer
        Public Sub New(ByVal ba() As Byte, bPullActivities As Boolean)
            MaxBadgeSize = Convert.ToInt32(ba(0))
            TotalAvailableActivities = BitConverter.ToInt32(ba, 1)
            NumberOfBadges = BitConverter.ToInt32(ba, 5)
            Overflow = Not Convert.ToInt32(ba(9)) = 0
            Crc = modByteFunctions.ByteArrayToHexString(ba, True, 2, 14)
            BadgeCrc = modByteFunctions.ByteArrayToHexString(ba, True, 2, 12)
            CurrentNumberOfActivities = 0
            If bPullActivities Then
                ' Bytes 16-19 are parsed as one base-16 number, in the order ReadHeader writes
                ' them. A parse failure gives -1, which DownloadActivities treats as no
                ' activities.
                Dim sHex As String = modByteFunctions.ByteArrayToHexString(ba, False, 4, 16)
                Try
                    CurrentNumberOfActivities = Convert.ToInt32(sHex, 16)
                Catch ex As Exception
                    CurrentNumberOfActivities = -1
                End Try
            End If
        End Sub
    End Class

#End Region

End Class
