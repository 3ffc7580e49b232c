' Talks to a Protrac receiver over a serial port: it builds and sends command packets, reads and
' checks the single reply, and splits a running byte stream into tag reports and other responses.
' Packets start with a start byte and a length byte that counts every byte except those first two,
' then carry the reader ID, message code and data. They end with a CRC-8 over everything before it
' and an end byte. SerialDataReceivedAndAppend grows a caller-owned buffer that
' ProtracProcessBuffer then consumes from the front. MoveArrayStart, LocateByte and GetCRC are the
' shared primitives under both paths.
Imports Ralvaria.Utilities.modByteFunctions

Public Module ProtracRFID
    ''' <summary>
    ''' Holds one private Byte per named tag-record field, all starting at zero; the class defines
    ''' no methods or properties.
    ''' </summary>
    Public Class cProtracTagData
        Dim packet_length As Byte = &H0
        Dim Receiver_ID As Byte = &H0
        Dim Tag_RSSI As Byte = &H0
        Dim Tag_Customer_Code_MSB As Byte = &H0
        Dim Tag_Customer_Code_LSB As Byte = &H0
        Dim Tag_Number_MSB As Byte = &H0
        Dim Tag_Number_middle_byte As Byte = &H0
        Dim Tag_Number_LSB As Byte = &H0
        Dim Tag_Age_1 As Byte = &H0
        Dim Tag_Switch_Count As Byte = &H0
        Dim Tag_Age_2 As Byte = &H0
        Dim Tag_Flags As Byte = &H0
        Dim Tag_Receiver_Byte As Byte = &H0
        Dim Temperature_MSB As Byte = &H0
        Dim Temperature_LSB As Byte = &H0
        Dim MAC_Address_6_Bytes As Byte = &H0
        Dim Tag_Age_3 As Byte = &H0
        Dim Tag_Age_4 As Byte = &H0
        Dim RSSI_Range As Byte = &H0
        Dim Checksum As Byte = &H0

    End Class


    ''' <summary>
    ''' Framing bytes: commands run from CMD_START to CMD_END, and responses from RSP_START to
    ''' RSP_END. RSP_TAG is the message code (17, same as GET_TAG_PACKET) that marks a tag report in
    ''' a stream.
    ''' </summary>
    Public Enum PROTRAC_BYTE_VAL As Integer
        CMD_START = &H55
        CMD_END = &HBB
        RSP_START = &HAA
        RSP_PING = 16
        RSP_TAG = 17
        RSP_END = &H44
    End Enum

    ''' <summary>
    ''' Byte offsets inside a packet; the message code sits at index 3 in both commands and
    ''' responses.
    ''' </summary>
    Public Enum PROTRAC_BYTE_LOC As Integer
        LOC_START = 0
        LOC_PACKET_LEN = 1
        LOC_RECEIVER_ID = 2
        LOC_REC_MSG_CODE = 3
        LOC_CMD_MSG_CODE = 3
    End Enum

    ''' <summary>
    ''' Smallest whole packet: start, length, reader ID, message code, CRC and end byte, so the
    ''' smallest valid length byte is 4.
    ''' </summary>
    Public Const PROTRAC_MIN_MSG_LEN = 6


    ''' <summary>
    ''' Consumes complete packets from the front of ba, leaving any incomplete tail in ba for the
    ''' next call. Packets that fail the CRC are dropped without a trace; valid tag reports go to
    ''' lstTags, and every other valid packet goes to losOtherResponses as hex text.
    ''' </summary>
    Public Sub ProtracProcessBuffer(ByRef ba As Byte(), ByRef lstTags As List(Of clsRFIDTag), Optional ByRef losOtherResponses As List(Of String) = Nothing)
        Dim iStart As Integer = 0

        Dim baMsg() As Byte = {}

        ' Fewer than 6 bytes can't hold a packet, so they stay buffered until more data arrives.
        While ba.Length >= PROTRAC_MIN_MSG_LEN
            iStart = LocateByte(ba, PROTRAC_BYTE_VAL.RSP_START)
            If iStart < 0 Then
                ' No start byte anywhere means nothing in the buffer can begin a packet, so it is
                ' all discarded.
                ReDim ba(-1)
                Return
            End If

            ' Drops any noise before the start byte so the candidate packet begins at index 0.
            MoveArrayStart(ba, iStart)

            If ba.Length < 2 Then
                Exit While
            End If

            ' Total packet size is the length byte plus the two bytes it doesn't count, e.g.
            ' length 6 gives an 8-byte packet.
            Dim iNewStart As Integer = ba(1) + 2

            ' A length too small for a real packet means this 0xAA was data, not a start byte;
            ' skipping just that byte lets the loop resync on the next one.
            If iNewStart < PROTRAC_MIN_MSG_LEN Then
                MoveArrayStart(ba, 1)
                Continue While
            End If

            ' The packet is still arriving; leaving ba intact lets the next call finish it.
            If ba.Length < iNewStart Then
                Exit While
            End If

            ' Cuts exactly one packet off the front into baMsg, shortening ba for the next pass.
            MoveArrayStart(ba, iNewStart, baMsg)

            If ValidatePacketCRC(baMsg) Then

                ' Index 3 is the message code.
                If baMsg(3) = PROTRAC_BYTE_VAL.RSP_TAG Then

                    Dim tagActivityInfo As clsRFIDTag = New clsRFIDTag(baMsg)
                    Dim bAddTagToReturnList As Boolean = True

                    If tagActivityInfo.bValid Then

                        'do some test before we just add the badge if its valid

                        If bAddTagToReturnList Then
                            lstTags.Add(tagActivityInfo)
                        End If
                    End If
                Else
                    ' The list is only created when a non-tag response actually shows up, so
                    ' callers that pass nothing get one back only in that case.
                    If losOtherResponses Is Nothing Then
                        losOtherResponses = New List(Of String)
                    End If
                    losOtherResponses.Add(ByteArrayToHexString(baMsg, False, -1, -1))
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Appends every byte the port currently holds to ba and returns True only when all reported
    ''' bytes were read. If more than 2 s passed since the previous call, ba is emptied first so a
    ''' stale partial packet can't merge with new data.
    ''' </summary>
    Public Function SerialDataReceivedAndAppend(ByRef sp As IO.Ports.SerialPort, ByRef ba As Byte(), Optional ByRef sErr As String = "No Error") As Boolean
        ' Static, so one timestamp is shared by every call in the process, whichever port or
        ' buffer is passed.
        Static dtLastReceived As DateTime = Now

        Dim lBytesRead As Integer = 0
        Dim lTotalRead As Integer = 0
        Dim lCurrentLen As Integer = 0

        Dim bReturn As Boolean = False

        If Not sp.IsOpen Then
            sErr = "Serial Port Closed"
            Return False
        End If

        ' The timestamp is updated even when the call later fails for lack of bytes, but not when
        ' the port is closed.
        If Now.Subtract(dtLastReceived).TotalMilliseconds > 2000 Then
            ReDim ba(-1)
        End If
        dtLastReceived = Now

        lTotalRead = sp.BytesToRead

        If lTotalRead < 1 Then
            sErr = "Zero bytes available to read in serial buffer."
            Return False
        End If

        lCurrentLen = ba.Length
        ' Grows ba to make room for the reported count right after the existing bytes.
        ReDim Preserve ba(lCurrentLen + lTotalRead - 1)

        lBytesRead = sp.Read(ba, lCurrentLen, lTotalRead)

        lCurrentLen += lBytesRead
        ' Shrinks ba back to what was actually read, so no zero padding is left behind after a
        ' short read.
        ReDim Preserve ba(lCurrentLen - 1)

        ' On a zero or short read, the port's input buffer is thrown away, but any bytes already
        ' read stay appended to ba.
        If lBytesRead = 0 Then
            sErr = "Zero bytes received in from serial read."
            sp.DiscardInBuffer()
        ElseIf lBytesRead <> lTotalRead Then
            sErr = "Could not read all bytes reported in buffer."
            sp.DiscardInBuffer()
        Else
            bReturn = True
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' Message codes placed at byte 3 of a command; the reply echoes the same code, which
    ''' ProtractResponseValidate checks.
    ''' </summary>
    Public Enum PROTRAC_COMMAND_CODE As Integer
        PING_RECEIVER = 16
        GET_TAG_PACKET = 17
        GET_RECEIVER_STATUS = 18
        GET_RECEIVER_ID = 19
        GET_RECEIVER_RSSI = 20
        GET_RECEIVER_CUSTOMER_CODE = 21
        GET_RECEIVER_MODE = 22
        GET_RECEIVER_IO = 23
        GET_RECEIVER_RANGE_STATUS = 24
        GET_RECEIVER_ALARMS_MODE = 25
        GET_RECEIVER_FIRMWARE_VERSION = 26
        GET_RSSI_EXTENDED = 27
        GET_MULTIPLE_TAG_PACKETS = 28
        GET_LED_AND_BEEPER_SETTINGS = 29
        GET_MAC_ADDRESS = 30
        GET_TAG_DATABASE_ENTRY = 31
        GET_RECEIVER_RSSI_STEP = 32
        GET_RECEIVER_VOLTAGE = 33
        GET_RECEIVER_RSSI_OFFSET = 34
        GET_RECEIVER_LOW_VOLTAGE_SETTING = 35
        GET_RECEIVER_BUFFER_SIZE = 36
        GET_RECEIVER_BUFFER_COUNT = 37
        GET_WIEGAND_BUFFER_TIME = 38
        GET_BUFFER_TIMEOUT = 39
        GET_SERIAL_NUMBER = 40
        GET_TCP_POLL_TIME = 41
        GET_RAM_INDEX = 42
        GET_RAM_DATA = 2
        GET_DURESS_OFFSET = 44
        GET_TAG_DATA_ENABLE = 45
        GET_RECEIVER_SECONDS = 46
        GET_RECEIVER_BUTTON_TAG = 47
        GET_TIME_AND_DATE = 48
        SET_RECEIVER_ID = 49
        SET_RECEIVER_RSSI = 50
        SET_RECEIVER_CUSTOMER_CODE = 51
        SET_RECEIVER_MODE = 52
        SET_RECEIVER_LOW_VOLTAGE_SETTING = 53
        SET_RECEIVER_IO = 54
        SET_RECEIVER_ALARMS_MODE = 56
        SET_RECEIVER_BAUD_RATE = 57
        SET_RAM_DUMP = 58
        SET_RSSI_EXT = 59
        SET_MAC_ADDRESS = 60
        SET_RECEIVER_RSSI_STEP = 61
        SET_RECEIVER_BUTTON_TAG = 63
        SET_RECEIVER_RF = 64
        SET_RECEIVER_RSSI_OFFSET = 65
        SET_LED_AND_BEEP_CONTROL = 66
        SET_RECEIVER_BUFFER_SIZE = 67
        SET_WIEGAND_BUFFER_TIME = 68
        SET_BUFFER_TIMEOUT = 69
        SET_TCP_POLL_TIME = 71
        SET_TIME_AND_DATE = 72
        SET_RAM_INDEX = 73
        SET_RAM_ERASE = 74
        SET_RECEIVER_OFF = 75
        SET_DURESS_OFFSET = 76
        SET_TAG_DATA_ENABLE = 77
        GET_TAG_SEEN_COUNT = 86
        SET_IO_CONTROL = 87
        GET_IO_CONTROL = 88
        SET_WIEGAND_DELAY_COUNT = 89
        GET_WIEGAND_DELAY_COUNT = 90
        RESPONSE_BAD_EEPROM_CRC = 91
    End Enum

    ''' <summary>
    ''' Builds a command of 6 + n bytes for n control bytes: start, length (4 + n), reader ID, code,
    ''' control bytes, CRC, end. With no control bytes, it gives 55 04 ID CODE CRC BB.
    ''' </summary>
    Public Function ProtracCreateBasicCommand(cmd As PROTRAC_COMMAND_CODE, Optional ucReaderID As Byte = 1, Optional ucControl As Byte() = Nothing) As Byte()
        Dim ucData() As Byte

        Dim iControlLen As Integer = 0

        If Not ucControl Is Nothing Then
            iControlLen = ucControl.Length
        End If

        ' Upper bound (4 + n) + 1 gives 6 + n elements.
        ReDim ucData((4 + iControlLen) + 1)

        ucData(0) = PROTRAC_BYTE_VAL.CMD_START
        ucData(1) = 4 + iControlLen
        ucData(2) = ucReaderID
        ucData(3) = cmd

        For i As Integer = 0 To iControlLen - 1
            ucData(4 + i) = ucControl(i)
        Next

        ' The CRC covers every byte before it, including the start byte.
        ucData(4 + iControlLen) = GetCRC(ucData, 4 + iControlLen)
        ucData(5 + iControlLen) = PROTRAC_BYTE_VAL.CMD_END

        Return ucData
    End Function

    ''' <summary>
    ''' Right-shift (least-significant-bit-first) CRC-8 polynomial value used by crc8.
    ''' </summary>
    Private Const CRC8_POLY As UShort = &H8C

    'Function for CRC.
    'implemeted as example from RFID User's Manual

    Public Function ValidatePacketCRC(baPacket() As Byte) As Boolean

        ' Recomputes the CRC over everything but the last two bytes and compares it with the
        ' second-to-last byte; the packet needs at least two bytes.
        Return GetCRC(baPacket, baPacket.Length - 2) = baPacket(baPacket.Length - 2)

    End Function

    ''' <summary>
    ''' Runs crc8 over indices iOffset to ilength - 1 starting from 0xFF, so ilength is an end
    ''' index, not a count after iOffset.
    ''' </summary>
    Public Function GetCRC(c() As Byte, ilength As Integer, Optional iOffset As Integer = 0) As Byte


        Dim crc As Byte = &HFF

        For i As Integer = iOffset To ilength - 1
            Dim data As Byte = c(i)
            crc = crc8(crc, (data))
        Next

        Return crc

    End Function

    ''' <summary>
    ''' Folds one byte in, then does 8 shift steps: a set low bit means shift right and XOR with the
    ''' polynomial, otherwise just shift.
    ''' </summary>
    Private Function crc8(crc As Byte, ByVal data As Byte) As Byte

        crc = crc Xor data

        For i As Integer = 0 To 8 - 1

            If (crc And &H1) <> 0 Then
                crc = (((crc >> 1)) And &HFF) Xor CRC8_POLY
            Else
                crc = (((crc >> 1)) And &HFF)
            End If
        Next

        Return crc
    End Function

    ''' <summary>
    ''' Removes the first iNewStartIndex bytes from ba and hands them back in baTrim. For example,
    ''' ba = {1,2,3,4,5} with 2 gives baTrim {1,2} and ba {3,4,5}; 0 leaves ba as is with an empty
    ''' baTrim, and the full length leaves ba empty.
    ''' </summary>
    Public Sub MoveArrayStart(ByRef ba() As Byte, iNewStartIndex As Integer, Optional ByRef baTrim As Byte() = Nothing)
        Dim iNewLen = ba.Length - iNewStartIndex

        If baTrim Is Nothing Then ReDim baTrim(-1)

        ' baTrim is always replaced with a new array of the removed size, so its incoming contents
        ' are never kept.
        ReDim baTrim(iNewStartIndex - 1)

        If iNewStartIndex > 0 Then
            'save off old info
            Array.Copy(ba, 0, baTrim, 0, iNewStartIndex)
            'move array up
            If iNewStartIndex < ba.Length Then
                ' Copying within one array is fine here because the data moves toward the front.
                Array.Copy(ba, iNewStartIndex, ba, 0, iNewLen)
            End If

            'trim array
            ReDim Preserve ba(iNewLen - 1)

        ElseIf iNewStartIndex < 0 Then
            'error case
            Throw New Exception("AdjustArray cannot have start negative")
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the first match at or after iOffset, or -1 if none or iOffset is past
    ''' the end.
    ''' </summary>
    Public Function LocateByte(bData() As Byte, val As Byte, Optional iOffset As Integer = 0) As Integer
        If iOffset <= bData.Length - 1 Then
            For i As Integer = iOffset To bData.Length - 1
                If bData(i) = val Then
                    Return i
                End If
            Next
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Blocks until iCnt bytes are stored in baRsp starting at iOff; each Read obeys the port's
    ''' ReadTimeout. An iCnt of -1 means whatever is buffered right now.
    ''' </summary>
    Public Sub SerialRead(sp As IO.Ports.SerialPort, ByRef baRsp As Byte(), Optional iOff As Integer = 0, Optional iCnt As Integer = -1, Optional sErr As String = "")
        If iCnt = -1 Then iCnt = sp.BytesToRead

        ' Resizes to exactly iOff + iCnt, keeping bytes already before iOff.
        ReDim Preserve baRsp(iCnt + iOff - 1)

        Dim iRead As Integer = 0
        ' A single SerialPort.Read may return fewer bytes than asked, hence the loop.
        While iRead < iCnt
            iRead += sp.Read(baRsp, iOff + iRead, iCnt - iRead)
        End While
        sErr = "RECV: " & ByteArrayToHexString(baRsp, True, iCnt, iOff)
    End Sub

    ''' <summary>
    ''' Sends one basic command and returns the reply's payload, starting at the echoed message
    ''' code. It throws if the reply is malformed, mismatched, too long or too short.
    ''' </summary>
    Public Function ProtracSendCmd(sp As IO.Ports.SerialPort, cmd As PROTRAC_COMMAND_CODE, Optional ucReaderID As Byte = 1, Optional iTimeoutMS As Integer = -1) As Byte()
        Dim baCmdPacket(0) As Byte
        Dim baCmd() As Byte
        Dim baRsp(1) As Byte
        Dim baMsg() As Byte
        Dim iRemainBuffer As Integer = 0

        Dim sError As String = ""

        If Not sp.IsOpen Then
            Throw New Exception("Reader Not Open")
        End If

        baCmd = ProtracCreateBasicCommand(cmd, ucReaderID)

        'clear buffers
        sp.DiscardInBuffer()

        ' Both the discard and the read clear stale input so the reply isn't mixed with older
        ' bytes.
        sp.ReadExisting()

        ' -1 selects a 500 ms read timeout.
        If iTimeoutMS = -1 Then sp.ReadTimeout = 500 Else sp.ReadTimeout = iTimeoutMS

        ' With no control bytes, the built command is exactly 6 bytes.
        sp.Write(baCmd, 0, 6)

        ' Reads just the start and length bytes first, to learn how many more bytes the reply has.
        SerialRead(sp, baRsp, 0, 2, sError)

        iRemainBuffer = baRsp(1)

        If iRemainBuffer + 2 < PROTRAC_MIN_MSG_LEN Then
            Throw New Exception("Bad packet length byte")
        End If

        ' If the rest isn't buffered yet, it waits about the time the whole reply takes on the
        ' wire at 10 bits per byte, with a 21 ms floor. For example, a length byte of 6 at 9600
        ' baud gives 8000/960 ≈ 8 ms, which is raised to 21.
        If sp.BytesToRead < iRemainBuffer Then

            Dim imultiplier = (iRemainBuffer + 2)
            Dim iTotal As Integer = CInt(1000 * imultiplier / (sp.BaudRate / 10))

            If iTotal < 21 Then iTotal = 21

            System.Threading.Thread.Sleep(iTotal)
        End If

        Dim iExisting As Integer = sp.BytesToRead

        ' Reads everything buffered before judging the count, so extra or missing bytes are
        ' consumed from the port and then rejected.
        SerialRead(sp, baRsp, 2, -1, sError)

        If iExisting > iRemainBuffer Then
            Throw New Exception("Extra Data Read Buffer: " & ByteArrayToHexString(baRsp, False, -1, -1))
        ElseIf iExisting < iRemainBuffer Then
            Throw New Exception("Not Enought Data in Read Buffer")
        End If

        ' Sized from the full reply length; ProtractResponseValidate fills it from the message
        ' code onward.
        ReDim baMsg(baRsp.Length - 5)

        ProtractResponseValidate(baRsp, baCmd, baMsg)

        Return baMsg
    End Function

    ''' <summary>
    ''' Checks the reply against its command in a fixed order and throws on the first failure. On
    ''' success, it copies the message code through the last data byte into baMsg.
    ''' </summary>
    Public Sub ProtractResponseValidate(baRsp() As Byte, baCmd() As Byte, Optional ByRef baMsg() As Byte = Nothing)
        If baRsp(0) <> PROTRAC_BYTE_VAL.RSP_START Then
            Throw New Exception("Bad start byte")
        End If

        ' Index 3 is read before the length check, so callers must pass at least 4 bytes, as
        ' ProtracSendCmd does.
        If baRsp(&H3) <> baCmd(&H3) Then
            Throw New Exception("Response not matched to command")
        End If

        If baRsp.Length <> baRsp(1) + 2 Then
            Throw New Exception("Received " & baRsp.Length & "bytes, expected " & baRsp(1))
        End If

        ' A reader ID of 0 in the command is rejected even if the reply echoes it.
        If (baCmd(&H2) <> baRsp(2)) Or baCmd(2) = 0 Then
            Throw New Exception("Incorrect reader response")
        End If


        If baRsp(baRsp.Length - 1) <> PROTRAC_BYTE_VAL.RSP_END Then
            Throw New Exception("Bad end byte")
        End If


        ' The length byte doubles as the CRC end index, because the CRC sits at total length - 2.
        If baRsp(baRsp.Length - 2) <> GetCRC(baRsp, baRsp(1)) Then
            Throw New Exception("Bad CRC byte")
        End If

        If Not baMsg Is Nothing Then
            Array.Copy(baRsp, 3, baMsg, 0, baRsp.Length - 5)
        End If

    End Sub
End Module
