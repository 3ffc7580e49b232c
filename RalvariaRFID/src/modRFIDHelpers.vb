' Helpers shared by the RFID reader code. They encode a UHF tag value into 12 bytes four ways, map
' reader-type and connection-mode enums to display names, and read and write extra reader settings
' as a Base64-serialized Hashtable. They also convert text to ASCII and check a reader over the
' network with a ping. The rest is enums and plain data holders.
Imports System.IO.Ports
Imports Ralvaria.Utilities.modByteFunctions
Imports Ralvaria.Utilities.modGeneral

Public Module modRFIDHelpers
    Public Enum ANTENNA_LOCATION_TYPES
        NONE
        DOOR
        ZONE
    End Enum

    ''' <summary>
    ''' Values double as indexes into asEncodeOptionDesriptions and asEncodeOptionExamples, so the
    ''' three must stay in the same order.
    ''' </summary>
    Public Enum EncodeOption
        'will pad zeros out the end
        String_At_Front = 0
        String_At_Back = 1
        Hex_Data_At_Front = 2
        Hex_Data_At_Back = 3
    End Enum

    Public Const g_iDumpScan = 30

    Public Structure RFIDUserInfo
        Public sFirstName As String
        Public sLastName As String
        Public bIsUHF As Boolean
        Public sBadge As String
        Public sRawBadgeData As String
        Public iBadge As Integer
        Public iFacilityCode As Integer
        Public sActivationDate As String
        Public sExpirationDate As String
        Public sCompanyName As String
        Public iGroupId As Integer
        Public iRFIDReaderId As Integer
    End Structure

    Public asEncodeOptionDesriptions() As String = {"String at Front", "String at Back", "Hex Data at Front", "Hex Data at Back"}

    Public asEncodeOptionExamples() As String = {"1234AB->313233344142000000000000", "1234AB->000000000000313233344142", "1234AB->1234AB000000000000000000", "1234AB->0000000000000000001234AB"}

    ''' <summary>
    ''' Always yields 12 bytes in baOutput and their hex text in sHexOutput. The string modes take
    ''' at most 12 characters as ASCII, and the hex modes take at most 24 hex digits, zero-padded on
    ''' the right for the Front modes and on the left for the Back modes.
    ''' </summary>
    Public Sub UHFBuildDataFromString(sInput As String, myEncodeOption As EncodeOption, ByRef baOutput() As Byte, Optional ByRef sHexOutput As String = "")
        Select Case myEncodeOption
            Case EncodeOption.String_At_Front
                If sInput.Length > 12 Then
                    Throw New Exception("Input String Longer Than 12 Characters Invalid for encoding mode: " & asEncodeOptionDesriptions(myEncodeOption))
                End If

                baOutput = StringToByteArrayASCII(sInput)

                ' Zero-pads the ASCII bytes on the right to 12.
                ReDim Preserve baOutput(11)

                sHexOutput = ByteArrayToHexString(baOutput, True, -1, -1)

            Case EncodeOption.String_At_Back
                If sInput.Length > 12 Then
                    Throw New Exception("Input String Longer Than 12 Characters Invalid for encoding mode: " & asEncodeOptionDesriptions(myEncodeOption))
                End If

                Dim ba() As Byte = StringToByteArrayASCII(sInput)

                ReDim baOutput(11)

                ' Right-aligns the bytes; for "1234AB" the 6 bytes land at offsets 6 to 11 after
                ' six zeros.
                Array.Copy(ba, 0, baOutput, 12 - ba.Length, ba.Length)

                sHexOutput = ByteArrayToHexString(baOutput, True, -1, -1)
            Case EncodeOption.Hex_Data_At_Front
                If sInput.Length > 24 Then
                    Throw New Exception("Input String Longer Than 24 Characters Invalid for encoding mode: " & asEncodeOptionDesriptions(myEncodeOption))
                End If

                ' Pads to 24 hex digits, i.e. 12 bytes; "1234AB" gets 18 zeros.
                Dim sExtraZeros As String = New String("0"c, 24 - sInput.Length)

                sHexOutput = sInput.ToUpper & sExtraZeros

                baOutput = HexStringToByteArray(sHexOutput)

                sHexOutput = ByteArrayToHexString(baOutput, True, -1, -1)
            Case EncodeOption.Hex_Data_At_Back
                If sInput.Length > 24 Then
                    Throw New Exception("Input String Longer Than 24 Characters Invalid for encoding mode: " & asEncodeOptionDesriptions(myEncodeOption))
                End If

                Dim sExtraZeros As String = New String("0"c, 24 - sInput.Length)

                sHexOutput = sExtraZeros & sInput.ToUpper

                baOutput = HexStringToByteArray(sHexOutput)

                sHexOutput = ByteArrayToHexString(baOutput, True, -1, -1)
            Case Else
                Throw New Exception("No Valid Encode Option")
        End Select
    End Sub

    ''' <summary>
    ''' Used by UnicodeToAsciiString; ASCIIEncoding turns characters outside 7-bit ASCII into "?".
    ''' </summary>
    Private ascii As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding()

    Public Class RFIDAntenna
        Public AntennaPort As Integer
        Public Power As Integer
    End Class

    Public Class cDebugGraphingInfo
        Public sTag As String
        Public bEntry As Boolean
        Public iLastindex As Integer
        Public htEntryActivities As New Hashtable
        Public htExitActivities As New Hashtable
        Public dDifference As Decimal
        Public dEntryCenter As Decimal
        Public dExitCenter As Decimal
        Public SameDirection As Boolean
        Public EntryAverageStart As Decimal
        Public ExitAverageStart As Decimal
        Public EntryAverageEnd As Decimal
        Public ExitAverageEnd As Decimal
        Public lEntryActivities As New List(Of cDebugInfo)
        Public lExitActivities As New List(Of cDebugInfo)
    End Class

    Public Class cDebugInfo
        Public iRSSI As Integer
        Public dSmoothedValue As Decimal

        ''' <summary>
        ''' This constructor leaves dSmoothedValue at 0.
        ''' </summary>
        Public Sub New(iRssiIncoming As Integer)
            iRSSI = iRssiIncoming
        End Sub

        Public Sub New(iRssiIncoming As Integer, dSmoothingValueIncoming As Decimal)
            iRSSI = iRssiIncoming
            dSmoothedValue = dSmoothingValueIncoming
        End Sub
    End Class

    Public Enum RFID_READER_TYPES
        ''' <summary>
        ''' LUNA_FACESTREAM has no case in GetReaderTypeName, so it is shown as "Unknown".
        ''' </summary>
        LUNA_FACESTREAM = -1
        TAGMASTER_XT_3 = 0
        PROTRAC = 1
        IMPINJ = 2
        ALIEN = 3
        FREEDOM = 4
    End Enum

    Public Enum RFID_CONNECTION_MODE
        TCPIP = 0
        SERIAL = 1
    End Enum

    ''' <summary>
    ''' The connection values RaiseConnectionEstablished reads: 0 failed, 1 (re-)established.
    ''' </summary>
    Public Enum REASON_CONNECTION_TYPE
        ONLY_TIME_NOT_CONNECTED = 0
        ONLY_TIME_CONNECTION = 1
    End Enum

    ''' <summary>
    ''' Every listed reader type returns its fixed name and any other value returns "Unknown"; the
    ''' initial empty assignment is never what the caller gets.
    ''' </summary>
    Public Function GetReaderTypeName(iType As RFID_READER_TYPES) As String
        GetReaderTypeName = ""
        Select Case iType
            Case RFID_READER_TYPES.TAGMASTER_XT_3
                Return "TagMasterXT-3"
            Case RFID_READER_TYPES.PROTRAC
                Return "Protrac"
            Case RFID_READER_TYPES.IMPINJ
                Return "Impinj Speedway Revolution"
            Case RFID_READER_TYPES.ALIEN
                Return "Alien"
            Case RFID_READER_TYPES.FREEDOM
                Return "Freedom Access"
            Case Else
                Return "Unknown"
        End Select
    End Function

    Public Function GetConnectionModeName(iMode As RFID_CONNECTION_MODE) As String
        GetConnectionModeName = ""
        Select Case iMode
            Case RFID_CONNECTION_MODE.TCPIP
                Return "TCPIP"
            Case RFID_CONNECTION_MODE.SERIAL
                Return "Serial"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Looks up one key in the settings table decoded from the Base64 text. If decoding gives
    ''' Nothing or the key is absent, it returns sDefault; a present key is used even if its value
    ''' is empty.
    ''' </summary>
    Public Function GetSettingsFromOtherSetting(sOtherSettings As String, sSettingToFind As String, Optional sDefault As String = "") As String
        GetSettingsFromOtherSetting = ""
        Dim htSetting As New Hashtable
        htSetting = DeSerializeDataFromB64(sOtherSettings)
        If htSetting IsNot Nothing AndAlso htSetting.Contains(sSettingToFind) Then
            GetSettingsFromOtherSetting = NullToString(htSetting.Item(sSettingToFind), "")
        Else
            GetSettingsFromOtherSetting = sDefault
        End If
    End Function

    Public Function GetAllSettingsFromOtherSetting(sOtherSettings As String) As Hashtable
        GetAllSettingsFromOtherSetting = DeSerializeDataFromB64(sOtherSettings)
    End Function

    ''' <summary>
    ''' Serializes the whole table through SerializeDatatoB64, while the two readers above decode
    ''' through DeSerializeDataFromB64.
    ''' </summary>
    Public Function FormatOtherSettingsHashForDBInsert(htSettings As Hashtable) As String
        FormatOtherSettingsHashForDBInsert = SerializeDatatoB64(htSettings)
    End Function

    ''' <summary>
    ''' Round-trips through ASCII, so each non-ASCII character comes back as "?".
    ''' </summary>
    Public Function UnicodeToAsciiString(sInput As String) As String
        Return ascii.GetString(ascii.GetBytes(sInput))
    End Function

    ''' <summary>
    ''' Pings the address once with a 5-byte payload and a 500 ms timeout and returns True only on
    ''' Success. Errors thrown by Ping.Send aren't caught here and reach the caller.
    ''' </summary>
    Function ReaderIsAvailable(sIPAddress As String) As Boolean
        Using pingSender As New Net.NetworkInformation.Ping()
        Dim options As New Net.NetworkInformation.PingOptions()

        options.DontFragment = True

        Dim data As String = "12345"
        Dim buffer As Byte() = System.Text.Encoding.Default.GetBytes(data)
        Dim timeout As Integer = 500
        Dim reply As Net.NetworkInformation.PingReply = pingSender.Send(sIPAddress, timeout, buffer, options)
        If reply.Status = Net.NetworkInformation.IPStatus.Success Then
            Return True
        Else
            Return False
        End If
        End Using

    End Function
End Module
