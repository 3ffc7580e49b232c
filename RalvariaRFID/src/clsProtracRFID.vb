Imports Ralvaria.Encryption
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports Ralvaria.Utilities

''' <summary>
''' Both constructors start the connection thread before InitializeBaseClass runs.
''' </summary>
Public Class clsProtracRFID
    Inherits cBaseRFIDClass

    ''' <summary>
    ''' Every TCP connection uses this fixed port.
    ''' </summary>
    Private Const m_iTCPIPPort As Integer = 10001
    Private m_thread As Threading.Thread

    Private m_tcpClient As TcpClient = Nothing
    Private m_serialPort As New SerialPort
    Private m_bIsR6000 As Boolean = False
    Public Event DataReceived(ByVal sData As String)
    Public Property IsR6000 As Boolean
        Get
            Return m_bIsR6000
        End Get
        Set
            m_bIsR6000 = Value
        End Set
    End Property

    Private m_bDebugData As Boolean = False

    Public Sub New(ByVal iComPort As Integer, ByVal iBaud As Integer, ByVal iReaderID As Integer, ByVal debugData As Boolean, ByVal iCollectionInterval As Integer, ByVal iWaitToAlarm As Integer, Optional ByVal bIsR6000 As Boolean = False)
        MyBase.New()
        m_iID = iReaderID
        m_bDebugData = debugData
        m_bAbortThread = False
        m_bConnected = False
        m_bIsR6000 = bIsR6000

        m_iConnectionType = RFID_CONNECTION_MODE.SERIAL
        m_iComPort = iComPort
        m_iBaudRate = iBaud

        m_iRFIDType = RFID_READER_TYPES.PROTRAC
        m_iTagCollectionIntervalMS = iCollectionInterval
        m_iWaitToAlarmMS = iWaitToAlarm

        'Start thread to connect
        m_thread = New Threading.Thread(AddressOf RunProtracThread)
        m_thread.Name = "Protrac Com " & iComPort
        ' A background thread does not keep the process alive on exit.
        m_thread.IsBackground = True
        m_thread.Start()
        InitializeBaseClass()
    End Sub

    Public Sub New(ByVal sIP As String, ByVal iReaderID As Integer, ByVal debugData As Boolean, ByVal iCollectionInterval As Integer, ByVal iWaitToAlarm As Integer)
        MyBase.New()
        m_iID = iReaderID
        m_bDebugData = debugData
        m_bAbortThread = False
        m_bConnected = False
        m_sIPAddress = sIP


        m_iConnectionType = RFID_CONNECTION_MODE.TCPIP
        m_iRFIDType = RFID_READER_TYPES.PROTRAC
        m_iTagCollectionIntervalMS = iCollectionInterval
        m_iWaitToAlarmMS = iWaitToAlarm

        'Start thread to connect
        m_thread = New Threading.Thread(AddressOf RunProtracThread)
        m_thread.Name = "Protrac " & sIP
        m_thread.IsBackground = True
        m_thread.Start()
        InitializeBaseClass()
    End Sub

    ''' <summary>
    ''' Sets the abort flag, then polls every 100 ms for up to 5 s for the thread to clear
    ''' m_bConnected. The thread is aborted only if it is still connected after 5 s. If it was
    ''' never connected this returns at once, and the thread exits on its next pass.
    ''' </summary>
    Public Overrides Sub Close()
        Dim bThreadTerminated = False
        m_bDisconnect = True
        m_bAbortThread = True

        Dim dateStart As DateTime = Now

        While m_bConnected
            Threading.Thread.Sleep(100)
            If Now - dateStart > New TimeSpan(0, 0, 5) Then
                bThreadTerminated = True
                Exit While
            End If
        End While

        If bThreadTerminated = True AndAlso m_thread IsNot Nothing Then m_thread.Abort()

    End Sub

    ''' <summary>
    ''' Each pass: keepalive ping after 30 s of silence, reconnect if disconnected or settings
    ''' changed, read tags, report state changes, flush tags. The loop ends only when
    ''' m_bAbortThread is set.
    ''' </summary>
    Private Sub RunProtracThread()
        Dim bLastConnectedOrOpenState As Boolean = False

        Dim lstTags As New List(Of clsRFIDTag)
        ' dtLastReceivedData starts at Now, so the first keepalive comes no sooner than 30 s
        ' after start.
        Dim dtLastReadTagData As DateTime = Now.AddMinutes(-1)
        Dim dtLastReceivedData As DateTime = DateTime.Now
        Dim dtLastPingData As DateTime = DateTime.MinValue
        Dim PingTime As New TimeSpan(0, 0, 30)


        Do
            Try

                ' This inner loop blocks the thread until the reader answers or an abort is
                ' requested. It retries about every 2 s: 1 s before the read and 1 s after it.
                If m_bConnected AndAlso DateTime.Now - dtLastReceivedData > PingTime Then
                    Dim bGotResponse = False
                    While bGotResponse = False
                        ' The connection is rebuilt only when settings changed or the
                        ' transport is dead. Otherwise the loop just pings again on the
                        ' existing connection.
                        If m_bSettingsChanged Or (Not IsObjectAlive()) Then
                            ReaderConnectionDispose()

                            ReaderConnectionCreate()

                            m_bSettingsChanged = False
                        End If

                        If Not m_bIsR6000 Then 'ping method will screw up R6000 communication, but connections speed up when this method is recognized
                            PingReader()
                        End If
                        Threading.Thread.Sleep(1000)
                        If ReadAndProcessStream(lstTags) = True Then
                            dtLastReceivedData = DateTime.Now
                            bGotResponse = True
                            m_bConnected = True
                        Else
                            If Not m_bIsR6000 Then 'ping method will screw up R6000 communication, but connections speed up when this method is recognized
                                m_bConnected = False
                                m_sErr = "No Error Was thrown but no response was returned from ping"
                            End If
                        End If

                        ' The state is reported on every retry. On a connected-to-disconnected
                        ' change this also disposes the connection, so the next retry finds it
                        ' dead and recreates it.
                        RaiseConnectionEstablishedFromChangedState(bLastConnectedOrOpenState)

                        If m_bAbortThread Then
                            m_bConnected = False
                            Exit While
                        End If
                        Threading.Thread.Sleep(1000)
                    End While

                End If

                ' The old client or port is always disposed before a new one is created.
                ' Unlike the keepalive path, the ping here is sent even for an R6000.
                If (Not m_bConnected Or m_bSettingsChanged) And (Not m_bAbortThread) Then
                    ReaderConnectionDispose()

                    ReaderConnectionCreate()

                    m_bSettingsChanged = False
                    PingReader()
                    Threading.Thread.Sleep(1000)
                    If ReadAndProcessStream(lstTags) = True Then
                        dtLastReceivedData = DateTime.Now
                        m_bConnected = True
                    Else
                        If Not m_bIsR6000 Then 'ping method will screw up R6000 communication, but connections speed up when this method is recognized
                            m_bConnected = False
                            m_sErr = "No Error Was thrown but no response was returned from ping"
                        End If
                    End If

                End If

                ' Clearing m_bConnected here is what ends the wait loop in Close. A state of
                ' -1 marks shutdown, as opposed to 0 or 1 for connection changes.
                If m_bAbortThread Then
                    ReaderConnectionDispose()
                    m_bConnected = False
                    RaiseConnectionEstablished(-1, m_iID, "")
                    Exit Do
                End If

                ' The return value is ignored here, so ordinary tag reads never refresh
                ' dtLastReceivedData. Only ping responses reset the 30 s timer, so a keepalive
                ' still runs every 30 s while tags are flowing.
                If m_bConnected Then ReadAndProcessStream(lstTags)

                RaiseConnectionEstablishedFromChangedState(bLastConnectedOrOpenState)


                Threading.Thread.Sleep(200)
            Catch ex As Exception
                ReaderConnectionDispose()
                ' Logging happens only if the reader was connected, so repeated connect
                ' failures while it is down are not logged every 200 ms.
                If bLastConnectedOrOpenState Then RaiseRFIDMessage(Utilities.Logging.LOG_TYPE.ERR, "Error in ProtracRFID Connect: " & GetExceptionText(ex, 25))
                ' This runs before m_bConnected is cleared, so a drop caused by an exception
                ' is reported on the next pass.
                RaiseConnectionEstablishedFromChangedState(bLastConnectedOrOpenState)
                m_bConnected = False
                Threading.Thread.Sleep(200)
            End Try

            ' Tags gathered anywhere in this pass, including from ping responses, are raised
            ' once and then cleared. This happens even after an exception.
            If lstTags.Count > 0 Then
                Dim dtNow = Now

                If lstTags.Count > 0 Then
                    RaiseTagsScanned(lstTags)
                    lstTags.Clear()
                End If
            End If

            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' Only the first 6 bytes of the command are written. Nothing is sent if the client is not
    ''' connected or the port is not open. The reply is picked up by ReadAndProcessStream.
    ''' </summary>
    Public Sub PingReader()
        'Prepare ping command
        Dim bBuf As Byte() = ProtracCreateBasicCommand(PROTRAC_COMMAND_CODE.PING_RECEIVER, 1, Nothing)

        'Send Command
        If m_iConnectionType = RFID_CONNECTION_MODE.TCPIP Then
            If m_tcpClient IsNot Nothing Then
                If m_tcpClient.Connected Then
                    m_tcpClient.GetStream.Write(bBuf, 0, 6)
                End If
            End If
        Else
            If m_serialPort.IsOpen Then
                m_serialPort.Write(bBuf, 0, 6)
            End If
        End If
    End Sub

    ''' <summary>
    ''' TcpClient.Connected reflects the last socket operation, not a live probe of the reader.
    ''' </summary>
    Private Function IsObjectAlive() As Boolean
        Dim bRet As Boolean = False
        If m_iConnectionType = RFID_CONNECTION_MODE.TCPIP Then
            If m_tcpClient IsNot Nothing Then
                If m_tcpClient.Connected Then
                    bRet = True
                End If
            End If
        ElseIf m_iConnectionType = RFID_CONNECTION_MODE.SERIAL Then
            bRet = m_serialPort.IsOpen
        End If

        Return bRet
    End Function

    Private Sub ReaderConnectionCreate()
        If m_iConnectionType = RFID_CONNECTION_MODE.TCPIP Then
            Try
                If m_tcpClient Is Nothing Then m_tcpClient = New TcpClient
                ' Anything that is not a dotted quad, such as a host name, is resolved through
                ' ConnectAsync(String). Dotted quads are parsed and connected directly.
                If Not Regex.IsMatch(m_sIPAddress, "^(?:[0-9]{1,3}\.){3}[0-9]{1,3}$") Then
                    ' Wait(5000) limits the connect to 5 s. A refused connection surfaces as
                    ' an exception and is rewrapped below.
                    If Not m_tcpClient.ConnectAsync(m_sIPAddress, m_iTCPIPPort).Wait(5000) Then
                        'Disconnect, no connection
                        Throw New Exception("Failed to Connect to IPAddress: " & m_sIPAddress)
                    End If
                Else
                    Dim pAddress As System.Net.IPAddress = System.Net.IPAddress.Parse(m_sIPAddress)

                    If Not m_tcpClient.ConnectAsync(pAddress, m_iTCPIPPort).Wait(5000) Then
                        Throw New Exception("Failed to Connect to IPv.4 Address: " & m_sIPAddress)
                    End If
                End If

            Catch ex As Exception
                Throw New Exception("Failed to create TCP object: " & ex.Message)
            End Try
        ElseIf m_iConnectionType = RFID_CONNECTION_MODE.SERIAL Then
            Dim bBuf(6) As Byte
            Try
                ' SerialPort throws if PortName or BaudRate is changed while the port is open.
                ' The caller disposes (closes) the port first for this reason.
                m_serialPort.PortName = "COM" & m_iComPort
                m_serialPort.BaudRate = m_iBaudRate

                m_serialPort.Parity = Parity.None
                m_serialPort.DataBits = 8
                m_serialPort.StopBits = StopBits.One
                m_serialPort.Handshake = System.IO.Ports.Handshake.None
                If m_bIsR6000 Then
                    ' DTR and RTS are held low before the open, so the wake-up raises them
                    ' from a known low state.
                    m_serialPort.RtsEnable = False
                    m_serialPort.DtrEnable = False
                End If
                ' The R6000 wake-up makes up to 5 attempts: open, raise DTR and RTS, check for
                ' incoming bytes, close, then wait 200 ms. The port is left open only after
                ' bytes arrive. After five silent attempts it stays closed and no exception is
                ' thrown.
                If m_bIsR6000 Then 'wake device up
                    For t = 0 To 4
                        m_serialPort.Open()
                        m_serialPort.ReadTimeout = 50
                        m_serialPort.DtrEnable = True
                        m_serialPort.RtsEnable = True
                        If Not m_serialPort.IsOpen Then Throw New Exception("Device did not wake up in the correct amount of time")
                        If m_serialPort.BytesToRead > 0 Then Exit For
                        m_serialPort.Close()
                        Threading.Thread.Sleep(200)
                    Next
                Else
                    m_serialPort.Open()
                End If
            Catch ex As Exception
                Throw New Exception("Could not Open " & m_serialPort.PortName & " at Baudrate " & m_iBaudRate & vbCrLf & ex.Message)
            End Try
        Else
            Throw New Exception("Not Serial or TCPIP - should never happen!")
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when processing yields at least one tag or status. baBuffer is Static,
    ''' so bytes left in it carry over to the next call on this instance.
    ''' </summary>
    Private Function ReadAndProcessStream(ByRef lstTags As List(Of clsRFIDTag)) As Boolean
        Static baBuffer As Byte() = New Byte() {}
        Dim bDataAvailable As Boolean = False
        Dim lstStatus As New List(Of String)

        If m_iConnectionType = RFID_CONNECTION_MODE.TCPIP Then

            If m_tcpClient IsNot Nothing Then
                If m_tcpClient.Connected Then
                    Dim ns As NetworkStream = m_tcpClient.GetStream
                    Do While ns.DataAvailable

                        'Read bytes
                        Dim baRead(1024) As Byte
                        ' A zero-length read trims baRead to an empty array and adds nothing
                        ' to the buffer.
                        Dim iLen = ns.Read(baRead, 0, 1024)

                        'Resize buffer before copy
                        ReDim Preserve baRead(0 To iLen - 1)

                        'Add to existing buffer
                        Dim iInitialLength As Integer = baBuffer.Length
                        ' For example, a 10-byte buffer plus a 4-byte read is resized to
                        ' indexes 0..13, and the new bytes are copied in from index 10.
                        ReDim Preserve baBuffer(0 To iInitialLength - 1 + baRead.Length)

                        'Copy into expanded array
                        Array.Copy(baRead, 0, baBuffer, iInitialLength, baRead.Length)

                    Loop

                    If baBuffer.Length > 0 Then
                        ProtracProcessBuffer(baBuffer, lstTags, lstStatus)
                        If lstTags.Count > 0 Or lstStatus.Count > 0 Then
                            bDataAvailable = True
                        End If
                    Else
                        ' m_sErr becomes the error text reported on the next disconnect.
                        m_sErr = "Nothing read"
                    End If

                Else
                    'Not connected
                    m_bConnected = False
                End If
            End If
        Else
            If SerialDataReceivedAndAppend(m_serialPort, baBuffer, m_sErr) = True Then
                ProtracProcessBuffer(baBuffer, lstTags, lstStatus)

                If lstTags.Count > 0 Or lstStatus.Count > 0 Then
                    bDataAvailable = True
                End If

            End If
        End If


        Return bDataAvailable
    End Function

    ''' <summary>
    ''' All exceptions are swallowed so this can be called from a Catch and in any state. The
    ''' TCP client is discarded and recreated, while the SerialPort object is only closed and
    ''' reused.
    ''' </summary>
    Private Sub ReaderConnectionDispose()
        Try
            If m_iConnectionType = RFID_CONNECTION_MODE.TCPIP Then
                If m_tcpClient IsNot Nothing Then
                    If m_tcpClient.Connected Then
                        m_tcpClient.GetStream.Close()
                    End If
                    m_tcpClient.Close()
                    m_tcpClient = Nothing
                End If
            Else
                m_serialPort.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Raises 1 on a change to connected, and 0 with m_sErr on a change to disconnected (also
    ''' disposing). Nothing is raised when the state is unchanged. ByRef updates the caller's
    ''' tracked state.
    ''' </summary>
    Private Sub RaiseConnectionEstablishedFromChangedState(ByRef bLastConnectedOrOpenState As Boolean)
        If bLastConnectedOrOpenState Then
            If m_bConnected = False Then
                ReaderConnectionDispose()
                RaiseConnectionEstablished(0, m_iID, m_sErr)
            End If
        ElseIf m_bConnected Then
            RaiseConnectionEstablished(1, m_iID, "")
        End If

        bLastConnectedOrOpenState = m_bConnected
    End Sub


    ''' <summary>
    ''' Returns the first index at or after iOffset holding val, or -1 if none or if iOffset is
    ''' past the end.
    ''' </summary>
    Private Function LocateByte(bData As Byte(), val As Byte, Optional iOffset As Integer = 0) As Integer
        If iOffset <= bData.Length - 1 Then
            For t = iOffset To bData.Length - 1
                If bData(t) = val Then Return t
            Next
        End If

        Return -1
    End Function

End Class

''' <summary>
''' bValid is set only by the two byte-array constructors; the other constructors leave it
''' False.
''' </summary>
Public Class clsRFIDTag
    Public TagNo As String = ""
    Public sHex As String
    Public TimeStamp As DateTime
    Public TimeStampInMS As Long
    Public iAntennaPort As Integer
    Public sTagLine As String
    Public Success As Boolean 'used for Vanguard Tags
    Public Message As String 'used for Vanguard Tags
    Public iCount As Integer = 1 'make sure if count isn't supplied, it's set to 1
    Public iRSSI As Integer

    ' some Specific Tag Readers return 3 byte WIFI Badge Data with a 16bit customer code
    ' the full 24 bit code is allocated as a 32 bit number with the upper byte
    ' set to zero
    <CLSCompliant(False)> Public ulTagCustomerCode As UInt32
    ' Some Specific Tag Readers return 3 byte WIFI Badge Data with a 16bit sequence number
    ' this allows up to 64k broadcast tags to coexist
    Public ulTagNumber As Integer
    ' Some Specific Tag Readers return 3 byte WIFI Badge Data with the additional of a 
    ' Sequence Number - to monitor tags
    Public iTagSequence As Integer
    ' Some Specific Tag Readers return 3 byte WIFI Badge Data with the additional of a 
    ' SwitchCount Number - to monitor tags in the battery replacement cycle
    Public iTagSwitchCount As Integer
    ' Some Specific Tag Readers return 3 byte WIFI Badge Data with the additional of a 
    ' Battery Voltage Value - to monitor Battery Life in the battery replacement cycle
    Public iTagBattery As Integer
    ' Some Specific Tag Readers return 3 byte WIFI Badge Data with the additional of a 
    ' 8bit flag value - to monitor Badge Stuatus
    ' The Mode field is in bits 0-5 of the flags byte and indicates the mode under which the badge is programmed to operate (This field is currently always set to 0x06 and should be ignored)
    ' The Status field is in bit 6 of the flags byte and indicates the badge is in provisional mode is set to 0
    ' the badge has either been provisioned by a Gateway or the provisioning timeout has been exceeded and MicroDeltaRoamNetworkDefaultMode set to MICRO_DELTAROAM_CLIENT_MODE (0x00) and the device will resume acting as a client.
    Public iTagFlags As Integer
#Region "Constructors"
    ''' <summary>
    ''' Standard Constructor for RFID Tag
    ''' </summary>
    ''' <param name="sTag">EPC String</param>
    ''' <param name="iANtennaPort">Integer Number of the Antenna Port</param>
    ''' <param name="dt">Datetime Object: PLEASE Ensure the date is converted to from UTC to local DateTime if it's in UTC format!</param>
    ''' <remarks></remarks>
    Sub New(ByVal sTag As String, ByVal iANtennaPort As Integer, ByVal dt As DateTime) 'adding this constructor so I can support the UTC time zone issue
        TimeStamp = dt
        ' Spaces are removed so that "AB CD" and "ABCD" give the same TagNo.
        TagNo = sTag.Replace(" ", "")
        Me.iAntennaPort = iANtennaPort
    End Sub

    Public Sub New(ByVal sTag As String, ByVal iANtennaPort As Integer)
        TagNo = sTag.Replace(" ", "")
        Me.iAntennaPort = iANtennaPort
    End Sub

    ''' <summary>
    ''' Parses Line
    ''' </summary>
    ''' <param name="sTagLine"></param>
    ''' <remarks>Parses the tag values from text tag data: the value after each identifier up to the next comma</remarks>
    Public Sub New(ByVal sTagLine As String)
        Me.sTagLine = sTagLine
        ' ToLocalTime treats a parsed value of Unspecified kind as UTC.
        If sTagLine.Contains("Last") Then TimeStamp = Convert.ToDateTime(ParseItem(sTagLine, "Last")).ToLocalTime
        If sTagLine.Contains("Tag") Then TagNo = ParseItem(sTagLine, "Tag")
        If String.IsNullOrEmpty(TagNo) Then TagNo = ParseItem(sTagLine, "EPC")
        ' The string value is converted implicitly, so non-numeric text throws
        ' InvalidCastException.
        If sTagLine.Contains("Ant") Then iAntennaPort = ParseItem(sTagLine, "Ant")
        If sTagLine.Contains("Count") Then iCount = ParseItem(sTagLine, "Count")
        If sTagLine.Contains("RSSI") Then iRSSI = ParseItem(sTagLine, "RSSI")
    End Sub

    ''' <summary>
    ''' Reads Binary Encoded data from an MD Teck Standard 16 Byte WIFI tag transmitter
    ''' </summary>
    ''' <remarks>The Datafield is in network byte order as detailed below:
    ''' OffsetLength(bytes) Field 	Value Range
    '''   0	          2	         Customer Code	    The Customer Code in network byte order. The default customer code is 0x2BD8
    '''   2	          3	         ID	                (high order byte is not used and always set to 0).
    '''   5	          1	         Sequence number	0 - 255
    '''   6	          1	         Switch Count	      0 - 255
    '''   7	          1	         Battery Voltage	  0 - 20
    '''   8            1	         Flags	 
    ''' The Mode field is in bits 0-5 of the flags byte and indicates the mode under which the badge is programmed to operate (This field is currently always set to 0x06 and should be ignored)
    ''' The Status field is in bit 6 of the flags byte and indicates the badge is in provisional mode is set to 0
    ''' the badge has either been provisioned by a Gateway or the provisioning timeout has been exceeded and MicroDeltaRoamNetworkDefaultMode set to MICRO_DELTAROAM_CLIENT_MODE (0x00) and the device will resume acting as a client.
    ''' </remarks>
    ''' <param name="baData">16 Byte String array starting after the 11 Byte header</param>
    Sub New(baData As Byte())
        ' if the data length is okay but the Report type is wrong
        If (baData.Length < 17) OrElse (baData(3) <> &H11) Then
            bValid = False
            Return
        End If

        ' Extract Data from the buffer
        TagNo = ((CInt(baData(7)) * &H10000) + (CInt(baData(8)) * &H100) + CInt(baData(9))).ToString
        TimeStamp = Now
        iAntennaPort = 1
        ' Raw byte, 0-255, with no scaling.
        iRSSI = baData(4)

        ' Bytes 5..6, big-endian: 01 00 gives 256.
        ulTagCustomerCode = CUInt((CInt(baData(5)) * &H100) + CInt(baData(6)))
        ulTagNumber = (CInt(baData(7)) * &H10000) + (CInt(baData(8)) * &H100) + CInt(baData(9))
        iTagSequence = baData(10)
        iTagSwitchCount = baData(11)
        iTagBattery = baData(12)
        iTagFlags = baData(13)
        bValid = True
    End Sub

    ''' <summary>
    ''' Constructor to Parse Freedom Runway Staff Tags from the ProtracRFID
    ''' </summary>
    ''' <param name="baData"></param>
    ''' <param name="dtLastRestartTime"></param>
    ''' <param name="iBadgeLength"></param>
    ''' <param name="sErr"></param>
    ''' <remarks></remarks>
    Sub New(ByVal baData As Byte(), ByVal dtLastRestartTime As DateTime, ByVal iBadgeLength As Integer, ByRef sErr As String)
        ' Starts valid and is cleared by either check below.
        bValid = True
        Message = "Freedom Activity Data: " & ByteArrayToHexString(baData, False, -1, -1)

        Const iByteOffset As Integer = 5
        Dim sSubstring As String
        Dim sBadgeData As String

        'Extract Status Values
        Dim bTagFull = ((baData(0) And 1) <> 0)
        Dim bSuccess = ((baData(0) And 2) <> 0)
        Dim bStatus As Byte = baData(0) And &HFC

        'Extract Total Seconds
        Dim triASByte As ULong = baData(1)
        triASByte += baData(2) * &H100
        triASByte += baData(3) * &H10000
        triASByte += CULng(baData(4)) * &H1000000UL

        'Attempt to Create Timestamp using new 2015 firmware base
        'This Converts Remaining UInt64 into seconds, then into a datetime starting Jan 1st, 1970 (AKA Unix Time)
        If triASByte >= 1420070400 Then  '1420070400 is a marker of the new protrac firmware in seconds, any value bigger than this will be parsed with 1970
            Dim dtNewStart As DateTime = New DateTime(1970, 1, 1)
            TimeStamp = dtNewStart.AddSeconds(triASByte)
        Else
            'Otherwise Attempt to Create Timestamp using the previous firmware - we add the seconds onto the epoch date
            TimeStamp = dtLastRestartTime.AddSeconds(triASByte)
        End If


        'Parse Bytes into Hex String with only Little Endian Hex Data
        sSubstring = ByteArrayToHexString(baData, False, iBadgeLength, iByteOffset)
        sBadgeData = HexStringToBinStr(sSubstring)

        'Remove 0's till the first 1 and remove the 1 itself
        Dim startIndex As Integer = sBadgeData.IndexOf("1")
        sBadgeData = sBadgeData.Substring(startIndex + 1)
        sSubstring = BinaryStringToHexString(sBadgeData, 2, False, False, True)

        ' TagNo is still empty at this point, so the error text shows no tag number.
        If TimeStamp > DateTime.Now.AddDays(1) Then
            sErr = "Invalid Freedom Tag: Freedom Tag Found but Timestamp in the future: " & vbCrLf & _
            "Tag Number- " & TagNo & vbCrLf & _
            "TimeStamp- " & TimeStamp & vbCrLf & _
            "Status Byte- " & bStatus & vbCrLf & _
            "Hex String- " & sSubstring
            bValid = False
        End If

        'Check for Invalid Freedom Tags - Freedom Tags with a value of 4095, and timestamp of 4095 = ffffffffff - this is a trigger from the tag, possible caused when a tag is removed
        Dim iLenCheck As Integer = iBadgeLength
        Dim sCheckString As String = ""
        For t As Integer = 0 To iLenCheck - 1
            sCheckString = sCheckString & "FF"
        Next

        If String.IsNullOrEmpty(sSubstring) OrElse sSubstring.ToUpper = sCheckString Then
            sErr = "Invalid Freedom Tag: Freedom Tag Found: " & vbCrLf & _
            "Tag Number- " & TagNo & vbCrLf & _
            "TimeStamp- " & TimeStamp & vbCrLf & _
            "Status Byte- " & bStatus & vbCrLf & _
            "Hex String- " & sSubstring
            bValid = False
        End If

        'Add length of badge data as first character of TagNo
        Dim iLen As Integer = sBadgeData.Length
        ' TagNo is "0x", then the bit count of the stripped badge data in hex, then the badge
        ' value in hex.
        TagNo = "0x" & Conversions.IntToHex(iLen, 1) & sSubstring

        ' Antenna port 1 marks the success bit set, and 2 marks it clear.
        If bSuccess Then
            iAntennaPort = 1
        Else
            iAntennaPort = 2
        End If

        ' Success holds bit 0 (tag full); bit 1 only selects the antenna port.
        Success = bTagFull
    End Sub
#End Region

    ''' <summary>
    ''' Returns the text after "Identifier:" up to the next comma. Spaces are removed except for
    ''' "Last", which keeps them for the date and time. For example, "Tag:AB 12,Ant:1" gives
    ''' "AB12".
    ''' </summary>
    Private Function ParseItem(ByVal sLine As String, ByVal sIdentifier As String) As String
        Dim iIndex As Integer = sLine.IndexOf(sIdentifier & ":") + sIdentifier.Length + 1
        Dim sSub As String = sLine.Substring(iIndex)
        Dim iIndex2 As Integer = sSub.IndexOf(",")
        If iIndex2 <> -1 Then
            sSub = sSub.Substring(0, iIndex2)
        End If
        If sIdentifier <> "Last" Then
            Return sSub.Replace(" ", "")
        Else
            Return sSub
        End If
    End Function

    Sub New(ByVal dr As DataRow)
        TimeStamp = NullToDate(dr("timestamp"))
        TagNo = NullToString(dr("ownertag"), "")
        Message = NullToString(dr("etype"), "")
        ' The comparison is case-insensitive, and any other etype gives Success False.
        If NullToString(dr("etype"), "").ToLower = "granted access" Then
            Success = True
        Else
            Success = False
        End If
        iAntennaPort = 1
    End Sub
    Public bValid As Boolean = False ' is only set to true if it's a genuine tag

End Class
