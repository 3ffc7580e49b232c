Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Plain property bag plus HTTP helpers; no method reads the configuration properties except the IP
''' address and credentials, so callers must copy values into query strings themselves (see
''' SetSettings).
''' </summary>
Public Class clsTagMaster

    ''' <summary>
    ''' Credentials start as empty strings and are wrapped in a NetworkCredential for each request,
    ''' so an unset login still sends a request and relies on the reader's response.
    ''' </summary>
    Private m_sUserName As String = ""
    Private m_sPassword As String = ""
    Private m_bDHCP As Boolean
    Private m_bBonjour As Boolean
    Private m_sHostName As String
    Private m_sDNSUserName As String
    Private m_sDNSPassword As String
    Private m_sDNSHostName As String
    ''' <summary>
    ''' Host part of every request URL; with no address set the URL has no host, and the resulting
    ''' exception ends up in the caller's sErr.
    ''' </summary>
    Private m_sIPAddress As String
    Private m_sNetmask As String
    Private m_sGateWay As String
    Private m_sExternalIPAddress As String = ""
    Private m_sPrimaryDNS As String = ""
    Private m_sSecondaryDNS As String
    Private m_sCarrierOneOn As Boolean
    Private m_sCarrierTwoOn As Boolean
    Private m_iAntennaOneLevel As Integer
    Private m_iAntennaTwoLevel As Integer
    Private m_bSingleTagMode As Boolean
    Private m_FilterType As FilterTypes
    Private m_sFilterTimeout As String
    Private m_bReadBeep As Boolean
    Private m_bReadBlink As Boolean
    Private m_bBlinkColor As BlinkColors
    Private m_sBlinkDuration As String
    Private m_bInputOneDebounce As Boolean
    Private m_bInputTwoDebounce As Boolean
    Private m_bInputThreeDebounce As Boolean
    Private m_bRestartOnError As Boolean
    Private m_sReaderName As String
    Private m_ReaderOperationMode As ReaderOperationModes
    Private m_LogModes As LogModes
    Private m_RelayMode As RelayModes
    Private m_IndicatorMode As IndicatorModes
    Private m_BuzzerMode As BuzzerModes
    Private m_OpenTimeInSeconds As Integer
    Private m_InductionLoopCapabilities As InductionLoopCapabilities
    Private m_ExternalReaderTypes As ExternalReaderTypes
    Private m_ExternalAntennaSupport As ExternalAntennaSupports
    Private m_AutoPurgeFunctionality As Boolean
    Private m_VendReporting As Boolean
    Private m_sExternalReaderName As String

    Enum BlinkColors
        Green
        Red
        Yellow
    End Enum

    Enum RelayModes
        Off
        AcceptedTags
        AllTags
    End Enum

    Enum InductionLoopCapabilities
        Off
        Input2
        Input3
    End Enum
    Enum ReaderOperationModes
        ReadTagsOnce
        Periodic_30Seconds
        Periodic_45Seconds
        Periodic_60Seconds
        Periodic_2Seconds
    End Enum

    Enum LogModes
        Off

        AcceptedTags
        AllTags
    End Enum

    Enum IndicatorModes
        Off
        Standard
        GreenforallTags
    End Enum

    Enum BuzzerModes
        Off
        AcceptedTags
        DeniedTags
        AllTags
    End Enum

    Enum ExternalReaderTypes
        Off
        Antenna
        ClientReader
    End Enum

    Enum ExternalAntennaSupports
        ANTI_PASSBACK
        TRACKING
        DUAL_ENTRANCE
    End Enum

    Enum FilterTypes
        [OFF]
        PERIODIC
        ONCE
        REPORT
    End Enum

    Public Property UserName As String
        Get
            Return m_sUserName
        End Get
        Set(value As String)
            m_sUserName = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return m_sPassword
        End Get
        Set(value As String)
            m_sPassword = value
        End Set
    End Property

    Public Property DHCP As Boolean
        Get
            Return m_bDHCP
        End Get
        Set(value As Boolean)
            m_bDHCP = value
        End Set
    End Property

    Public Property Bonjour As Boolean
        Get
            Return m_bBonjour
        End Get
        Set(value As Boolean)
            m_bBonjour = value
        End Set
    End Property

    Public Property Hostname As String
        Get
            Return m_sHostName
        End Get
        Set(value As String)
            m_sHostName = value
        End Set
    End Property

    Public Property DNSUserName As String
        Get
            Return m_sDNSUserName
        End Get
        Set(value As String)
            m_sDNSUserName = value
        End Set
    End Property

    Public Property DNSPassword As String
        Get
            Return m_sDNSPassword
        End Get
        Set(value As String)
            m_sDNSPassword = value
        End Set
    End Property

    Public Property DNSHostname As String
        Get
            Return m_sDNSHostName
        End Get
        Set(value As String)
            m_sDNSHostName = value
        End Set
    End Property

    Public Property IPAddress As String
        Get
            Return m_sIPAddress
        End Get
        Set(value As String)
            m_sIPAddress = value
        End Set
    End Property

    Public Property Netmask As String
        Get
            Return m_sNetmask
        End Get
        Set(value As String)
            m_sNetmask = value
        End Set
    End Property

    Public Property Gateway As String
        Get
            Return m_sGateWay
        End Get
        Set(value As String)
            m_sGateWay = value
        End Set
    End Property

    Public Property ExternalIPAddress As String
        Get
            Return m_sExternalIPAddress
        End Get
        Set(value As String)
            m_sExternalIPAddress = value
        End Set
    End Property

    Public Property PrimaryDNS As String
        Get
            Return m_sPrimaryDNS
        End Get
        Set(value As String)
            m_sPrimaryDNS = value
        End Set
    End Property

    Public Property SecondaryDNS As String
        Get
            Return m_sSecondaryDNS
        End Get
        Set(value As String)
            m_sSecondaryDNS = value
        End Set
    End Property

    Public Property CarrierOneOn As Boolean
        Get
            Return m_sCarrierOneOn
        End Get
        Set(value As Boolean)
            m_sCarrierOneOn = value
        End Set
    End Property

    Public Property CarrierTwoOn As Boolean
        Get
            Return m_sCarrierTwoOn
        End Get
        Set(value As Boolean)
            m_sCarrierTwoOn = value
        End Set
    End Property

    Public Property ReaderOneLevel As Integer
        Get
            Return m_iAntennaOneLevel
        End Get
        Set(value As Integer)
            ' Accepts only 0 to 100 inclusive; any other value shows a message box and leaves the
            ' previous level in place, so the setter never throws.
            If (value > -1 And value < 101) Then
                m_iAntennaOneLevel = value
            Else
                MsgBox("Reader levels must be between 0 and 100")
            End If

        End Set
    End Property

    Public Property ReaderTwoLevel As Integer
        Get
            Return m_iAntennaTwoLevel
        End Get
        Set(value As Integer)
            ' Same 0 to 100 rule as ReaderOneLevel, kept independently for the second antenna
            ' level.
            If (value > -1 And value < 101) Then
                m_iAntennaTwoLevel = value
            Else
                MsgBox("Reader levels must be between 0 and 100")
            End If

        End Set
    End Property

    Public Property SingleTagMode As Boolean
        Get
            Return m_bSingleTagMode
        End Get
        Set(value As Boolean)
            m_bSingleTagMode = value
        End Set
    End Property

    Public Property FilterType As FilterTypes
        Get
            Return m_FilterType
        End Get
        Set(value As FilterTypes)
            m_FilterType = value
        End Set
    End Property

    Public Property FilterTimeout As String
        Get
            Return m_sFilterTimeout
        End Get
        Set(value As String)
            m_sFilterTimeout = value
        End Set
    End Property

    Public Property ReadBeep As Boolean
        Get
            Return m_bReadBeep
        End Get
        Set(value As Boolean)
            m_bReadBeep = value
        End Set
    End Property

    Public Property ReadBlink As Boolean
        Get
            Return m_bReadBlink
        End Get
        Set(value As Boolean)
            m_bReadBlink = value
        End Set
    End Property

    Public Property BlinkColor As BlinkColors
        Get
            Return m_bBlinkColor
        End Get
        Set(value As BlinkColors)
            m_bBlinkColor = value
        End Set
    End Property

    Public Property BlinkDuration As String
        Get
            Return m_sBlinkDuration
        End Get
        Set(value As String)
            m_sBlinkDuration = value
        End Set
    End Property

    Public Property InputOneDebounce As Boolean
        Get
            Return m_bInputOneDebounce
        End Get
        Set(value As Boolean)
            m_bInputOneDebounce = value
        End Set
    End Property

    Public Property InputTwoDebounce As Boolean
        Get
            Return m_bInputTwoDebounce
        End Get
        Set(value As Boolean)
            m_bInputTwoDebounce = value
        End Set
    End Property

    Public Property InputThreeDebounce As Boolean
        Get
            Return m_bInputThreeDebounce
        End Get
        Set(value As Boolean)
            m_bInputThreeDebounce = value
        End Set
    End Property

    Public Property RestartOnError As Boolean
        Get
            Return m_bRestartOnError
        End Get
        Set(value As Boolean)
            m_bRestartOnError = value
        End Set
    End Property

    ''' <summary>
    ''' Declared without a type, so the property and its setter value are Object and any value is
    ''' stored as given into the String field.
    ''' </summary>
    Public Property ReaderName
        Get
            Return m_sReaderName
        End Get
        Set(value)
            m_sReaderName = value
        End Set
    End Property

    Public Property ReaderOperationMode As ReaderOperationModes
        Get
            Return m_ReaderOperationMode
        End Get
        Set(value As ReaderOperationModes)
            m_ReaderOperationMode = value
        End Set
    End Property

    Public Property LogMode As LogModes
        Get
            Return m_LogModes
        End Get
        Set(value As LogModes)
            m_LogModes = value
        End Set
    End Property

    Public Property RelayMode As RelayModes
        Get
            Return m_RelayMode
        End Get
        Set(value As RelayModes)
            m_RelayMode = value
        End Set
    End Property

    Public Property IndicatorMode
        Get
            Return m_IndicatorMode
        End Get
        Set(value)
            m_IndicatorMode = value
        End Set
    End Property

    Public Property BuzzerMode As BuzzerModes
        Get
            Return m_BuzzerMode
        End Get
        Set(value As BuzzerModes)
            m_BuzzerMode = value
        End Set
    End Property

    Public Property OpenTimeInSeconds As Integer
        Get
            Return m_OpenTimeInSeconds
        End Get
        Set(value As Integer)
            m_OpenTimeInSeconds = value
        End Set
    End Property

    Public Property InductionLoopCapability As InductionLoopCapabilities
        Get
            Return m_InductionLoopCapabilities
        End Get
        Set(value As InductionLoopCapabilities)
            m_InductionLoopCapabilities = value
        End Set
    End Property

    Public Property ExternalReaderType As ExternalReaderTypes
        Get
            Return m_ExternalReaderTypes
        End Get
        Set(value As ExternalReaderTypes)
            m_ExternalReaderTypes = value
        End Set
    End Property

    Public Property ExternalAntennaSupport As ExternalAntennaSupports
        Get
            Return m_ExternalAntennaSupport
        End Get
        Set(value As ExternalAntennaSupports)
            m_ExternalAntennaSupport = value
        End Set
    End Property

    Public Property AutoPurgeFunctionality As Boolean
        Get
            Return m_AutoPurgeFunctionality
        End Get
        Set(value As Boolean)
            m_AutoPurgeFunctionality = value
        End Set
    End Property

    Public Property VendReporting As Boolean
        Get
            Return m_VendReporting
        End Get
        Set(value As Boolean)
            m_VendReporting = value
        End Set
    End Property

    Public Property ExternalReaderName
        Get
            Return m_sExternalReaderName
        End Get
        Set(value)
            m_sExternalReaderName = value
        End Set
    End Property

    ''' <summary>
    ''' Produces "---------------------------" followed by the current tick count as lowercase hex,
    ''' so the boundary differs between calls made at different ticks but repeats within the same
    ''' tick.
    ''' </summary>
    Public Function CreateFormDataBoundary()
        Return "---------------------------" + DateTime.Now.Ticks.ToString("x")
    End Function

    ''' <summary>
    ''' Writes each dictionary entry as a separate form-data part in the dictionary's enumeration
    ''' order and returns the same stream it was given. iByteSize is incremented by each part's
    ''' UTF-8 byte count: with boundary "B", key "a" and value "1", the part "--B", CRLF, the
    ''' Content-Disposition line, CRLF, a blank CRLF, "1" and CRLF comes to 52 bytes, so a counter
    ''' starting at 0 ends at 52.
    ''' </summary>
    Public Function WriteMultiPartFormData(ByRef di As Dictionary(Of String, String), ByVal Stream As Stream, ByVal mimeBoundary As String, Optional ByRef iByteSize As Integer = -1)
        Dim itemTemplate As String = "--{0}" & vbCrLf & "Content-Disposition: form-data; name=""{1}""" & vbCrLf & vbCrLf & "{2}" & vbCrLf
        ' A missing or empty dictionary returns Nothing before the stream and boundary are
        ' checked, so that case never throws even with a Nothing stream.
        If di Is Nothing Then
            Return Nothing
        End If

        If di.Count = 0 Then
            Return Nothing
        End If

        ' Checked only after the dictionary tests, so an empty dictionary with a Nothing stream
        ' still returns Nothing rather than throwing.
        If Stream Is Nothing Then
            Throw New ArgumentNullException("stream")
        End If

        If mimeBoundary.Length = 0 Then
            Throw New ArgumentException("Mime boundary may not be empty.", "mimeBoundary")
        End If

        ' No closing boundary is written here; the caller appends "--boundary--" after the last
        ' part.
        For Each key In di.Keys
            Dim stringKey = (key)
            Dim formItem = String.Format(itemTemplate, mimeBoundary, stringKey, di(stringKey))
            Dim formItemBytes = UTF8Encoding.UTF8.GetBytes(formItem)
            ' The optional counter defaults to -1, so a caller reading it must pass its own
            ' starting value, as PostWithMultipartData does with 0.
            iByteSize = iByteSize + formItemBytes.Length
            Stream.Write(formItemBytes, 0, formItemBytes.Length)
        Next

        Return Stream
    End Function

    ''' <summary>
    ''' Writes the text as a single file part under formKey, always with the file name
    ''' "Ralvaria.txt". In VB, Nothing compares equal to "", so a missing string and an empty one
    ''' both throw ArgumentNullException.
    ''' </summary>
    Public Sub WriteMultiPartFormData(ByVal sStringData As String, ByRef memStream As Stream, ByVal mimeBoundary As String, ByVal mimeType As String, ByVal formKey As String, Optional ByRef iByteSize As Integer = -1)
        ' Part header only: the boundary line, a Content-Disposition with name and filename, a
        ' Content-Type line and the blank line that separates headers from content.
        Dim itemTemplate1 As String = "--{0}" & vbCrLf & "Content-Disposition: form-data; name=""{1}""; filename=""{2}""" & vbCrLf & "Content-Type: {3}" & vbCrLf & vbCrLf
        Dim fileName As String

        ' Validation order matters for diagnostics: the content is checked first, then the
        ' boundary, stream, MIME type and form key, and the first failure found is reported.
        If (sStringData = "") Then
            Throw New ArgumentNullException("file")
        End If

        If mimeBoundary Is Nothing Then
            Throw New ArgumentNullException("mimeBoundary")
        End If

        If memStream Is Nothing Then
            Throw New ArgumentNullException("Stream")
        End If

        If mimeBoundary.Length = 0 Then
            Throw New ArgumentException("MIME boundary may not be empty.", "mimeBoundary")
        End If

        If mimeType Is Nothing Then
            Throw New ArgumentNullException("mimeType")
        End If

        If mimeType.Length = 0 Then
            Throw New ArgumentException("MIME type may not be empty.", "mimeType")
        End If

        If formKey Is Nothing Then
            Throw New ArgumentNullException("formKey")
        End If

        If formKey.Length = 0 Then
            Throw New ArgumentException("Form key may not be empty.", "formKey")
        End If

        ' The file name is fixed; formKey only sets the form field name, so the receiving page
        ' sees the same file name for every upload.
        fileName = "Ralvaria.txt"

        Dim formItem = String.Format(itemTemplate1, mimeBoundary, formKey, fileName, mimeType)
        Dim formItemBytes = UTF8Encoding.UTF8.GetBytes(formItem)
        memStream.Write(formItemBytes, 0, formItemBytes.Length)

        ' The text is written as UTF-8 bytes with no transfer encoding, directly after the part
        ' header.
        Dim bytes() As Byte = UTF8Encoding.UTF8.GetBytes(sStringData)
        memStream.Write(bytes, 0, bytes.Length)
        Dim line = System.Text.Encoding.Default.GetString(bytes)

        ' Each part ends with CRLF so that the next "--boundary" starts on its own line, as
        ' multipart parsing requires.
        Dim footerForm = UTF8Encoding.UTF8.GetBytes(vbCrLf)
        memStream.Write(footerForm, 0, footerForm.Length)
    End Sub

    ''' <summary>
    ''' Returns the response body as text, or "" when anything fails, with the exception message
    ''' placed in sErr. Path is appended directly to the host, so it must begin with "/". bPost
    ''' chooses POST or GET; with GET the body is built in memory and never sent, so only the URL
    ''' reaches the reader.
    ''' </summary>
    Public Function PostWithMultipartData(ByVal fileMimeType As String, ByVal fileFormKey As String, ByVal Path As String, Optional ByVal sStringData As String = "", Optional ByVal di As Dictionary(Of String, String) = Nothing, Optional ByVal bPost As Boolean = True, Optional ByRef sErr As String = "") As String
        Dim returnValue As String = ""
        Dim requestStream As Stream = Nothing

        Try
            ' Uri parsing runs inside the Try, so a malformed address or path becomes an sErr
            ' message instead of an exception to the caller.
            Dim uri As New Uri("http://" & m_sIPAddress & Path)

            Dim headerItems(11) As String
            Dim sFormHeader As String

            ' WebRequest.Create returns a WebRequest, and for an http URL the object is an
            ' HttpWebRequest, which is what the assignment relies on.
            Dim request As HttpWebRequest = WebRequest.Create(uri.AbsoluteUri)

            If (bPost) Then
                request.Method = "POST"
            Else
                request.Method = "GET"
            End If

            ' KeepAlive is requested although HTTP/1.0 is set below; the Connection header written
            ' into the body is plain text and does not affect the transport.
            request.KeepAlive = True
            Dim nc As NetworkCredential = New NetworkCredential(UserName, Password)
            request.Credentials = nc

            Dim mimeBoundary As String
            ' The same boundary string must appear in the Content-Type header, in every part and
            ' in the closing line, so it is created once and passed to every writer.
            mimeBoundary = (CreateFormDataBoundary())

            request.ContentType = "multipart/form-data; boundary=" & mimeBoundary
            request.Accept = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
            request.Referer = uri.AbsoluteUri
            ' HTTP/1.0 disables chunked transfer, so the body is buffered and sent with a
            ' Content-Length once GetResponse is called.
            request.ProtocolVersion = HttpVersion.Version10

            ' A GET carries no body (GetRequestStream throws for it), so its parts go to a stream
            ' that is not sent.
            requestStream = If(bPost, request.GetRequestStream(), New MemoryStream())

            Dim iByteSize As Integer
            iByteSize = 0
            Dim headerForm As String

            ' Mimics a browser request line and headers as text; nine placeholders, 0 to 8, are
            ' filled from headerItems.
            headerForm = "{0} {1}" & vbCrLf &
                         "Host: {2}" & vbCrLf &
                         "Accept: {3}" & vbCrLf &
                         "Accept-Language: {4}" & vbCrLf &
                         "Accept-Encoding: {5}" & vbCrLf &
                         "Referer: {6}" & vbCrLf &
                         "Connection: {7}" & vbCrLf &
                         "Content-Type: {8}" & vbCrLf & vbCrLf

            ' Slots 9 to 11 of headerItems stay Nothing; String.Format only reads the indices that
            ' the template names.
            headerItems(0) = request.Method
            headerItems(1) = Path
            headerItems(2) = m_sIPAddress
            headerItems(3) = request.Accept
            headerItems(4) = "en-US, en;q=0.5"
            headerItems(5) = "gzip, deflate"
            headerItems(6) = request.Referer
            headerItems(7) = "keep-alive"
            headerItems(8) = request.ContentType

            ' The formatted block goes into the body ahead of the first boundary, where multipart
            ' parsing treats it as preamble text that receivers skip.
            sFormHeader = String.Format(headerForm, headerItems)

            Dim bytes As Byte() = Encoding.UTF8.GetBytes(sFormHeader)
            requestStream.Write(bytes, 0, bytes.Length)

            ' An empty sStringData skips the file part, because that overload throws on empty
            ' text.
            If sStringData <> "" Then
                WriteMultiPartFormData(sStringData, requestStream, mimeBoundary, fileMimeType, fileFormKey, iByteSize)
            End If

            ' A non-Nothing but empty dictionary adds no parts, since the dictionary overload
            ' returns immediately for zero entries.
            If (di IsNot Nothing) Then
                WriteMultiPartFormData(di, requestStream, mimeBoundary, iByteSize)
            End If

            ' The closing delimiter is the boundary with "--" on both sides and no trailing CRLF;
            ' it must be the last bytes written before the response is requested.
            Dim footer As Byte() = Encoding.UTF8.GetBytes("--" & mimeBoundary & "--")
            requestStream.Write(footer, 0, footer.Length)

            ' Only at this point are the buffered body and headers sent; network, authentication
            ' and HTTP error statuses all surface here and are caught below.
            Dim response As HttpWebResponse = request.GetResponse()
            Dim reader As New StreamReader(response.GetResponseStream())
            requestStream.Close()

            returnValue = reader.ReadToEnd()
            ' Closing frees the connection for the next request (Mono does not on reading to the end).
            response.Close()

        Catch ex As Exception
            ' Only sErr carries the failure; returnValue is still "" because it is assigned only
            ' after the response has been read.
            requestStream = Nothing
            sErr = ex.Message
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Performs a GET on the stored address plus Path and returns the page text, or "" on failure
    ''' with the message in sErr. SetSettings and SetDefaults apply configuration by passing their
    ''' query strings through this method.
    ''' </summary>
    Public Function DownloadLists(Optional Path As String = "", Optional ByRef sErr As String = "") As String
        Dim sRet As String
        Dim pageData As String = ""

        Try
            Dim request As HttpWebRequest = WebRequest.Create("http://" & m_sIPAddress & Path)
            ' PreAuthenticate together with Credentials lets follow-up requests to the same URI
            ' send the authorization header without waiting for a challenge, and the timeout caps
            ' each wait at 10 seconds.
            request.PreAuthenticate = True
            request.Timeout = 10000

            Dim nc As NetworkCredential = New NetworkCredential(UserName, Password)
            request.Credentials = nc

            Dim response As HttpWebResponse = Nothing
            Dim webStream As Stream
            Try
                ' Failures while getting the response return "" at once with the message; failures
                ' while reading the body fall to the outer Catch, which also leaves the result
                ' empty.
                request.GetResponse().GetResponseStream()
                response = request.GetResponse()
            Catch ex As Exception
                ex.ToString()
                sErr = ex.Message
                Return ""
            End Try

            webStream = response.GetResponseStream()
            Dim reader As New StreamReader(webStream)
            ' The whole body is read before closing the reader and response, so the connection is
            ' released only after all data is in memory.
            pageData = reader.ReadToEnd
            reader.Close()
            response.Close()

        Catch ex As Exception
            sErr = ex.Message
        End Try
        sRet = pageData
        Return sRet
    End Function

    ''' <summary>
    ''' Posts a url-encoded action to the reader's events page: True sends the Vend action and False
    ''' sends Lower. It returns the response page, or "" with the message in sErr.
    ''' </summary>
    Public Function VendOrLowerGate(ByVal bOpenGate As Boolean, Optional ByRef sErr As String = "") As String
        Dim returnValue As String = ""

        Try
            Dim uri As New Uri("http://" & m_sIPAddress & "/cgi-bin/acts/events.cgi")

            Dim headerItems(10) As String

            Dim request As HttpWebRequest = WebRequest.Create(uri.AbsoluteUri)
            request.Method = "POST"

            request.ProtocolVersion = HttpVersion.Version10

            request.Accept = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
            ' The Referer is a bare path rather than a full URL and is passed to the server
            ' unchanged.
            request.Referer = "/cgi-bin/acts/personnel.cgi"
            request.ContentType = "application/x-www-form-urlencoded"

            Dim nc As NetworkCredential = New NetworkCredential(UserName, Password)
            request.Credentials = nc

            headerItems(0) = request.Method
            headerItems(1) = "/cgi-bin/acts/personnel.cgi"
            headerItems(2) = m_sIPAddress
            headerItems(3) = request.UserAgent
            headerItems(4) = request.Accept
            headerItems(5) = "en-US, en;q=0.5"
            headerItems(6) = "gzip, deflate"
            headerItems(7) = request.Referer
            headerItems(8) = "keep-alive"
            headerItems(9) = request.ContentType

            ' Getting the request stream fixes the headers, so Method, ContentType,
            ' ProtocolVersion and Credentials must all be set before this call.
            Dim requestStream As Stream = request.GetRequestStream()

            Dim requestedQuery As String = ""

            ' The msg field is always sent empty; only actionA changes between the two cases.
            If bOpenGate = True Then
                requestedQuery = "msg=&actionA=Vend"
            Else
                requestedQuery = "msg=&actionA=Lower"
            End If

            Dim requestedQueryBytes As Byte() = Encoding.UTF8.GetBytes(requestedQuery)
            requestStream.Write(requestedQueryBytes, 0, requestedQueryBytes.Length)

            ' The response is requested before the request stream is closed; with HTTP/1.0 the
            ' body is already buffered, so GetResponse sends it.
            Dim response As HttpWebResponse = request.GetResponse()
            Dim reader As New StreamReader(response.GetResponseStream())
            requestStream.Close()

            returnValue = reader.ReadToEnd()
            ' Closing frees the connection for the next request (Mono does not on reading to the end).
            response.Close()

        Catch ex As Exception
            sErr = ex.Message
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Posts the personnel page's bulk delete, adding one "targ" field per list entry, and returns
    ''' the response page or "" with the message in sErr. A Nothing list throws inside the Try and
    ''' is reported through sErr.
    ''' </summary>
    Public Function DeleteUsers(ByVal lstDeleteParameters As List(Of String), Optional ByRef sErr As String = "") As String
        Dim returnValue As String = ""

        Try
            ' Same request setup as VendOrLowerGate except for the target page, which here is the
            ' personnel page itself.
            Dim uri As New Uri("http://" & m_sIPAddress & "/cgi-bin/acts/personnel.cgi")

            Dim headerItems(10) As String

            Dim request As HttpWebRequest = WebRequest.Create(uri.AbsoluteUri)
            request.Method = "POST"

            request.ProtocolVersion = HttpVersion.Version10

            request.Accept = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
            request.Referer = "/cgi-bin/acts/personnel.cgi"
            request.ContentType = "application/x-www-form-urlencoded"

            Dim nc As NetworkCredential = New NetworkCredential(UserName, Password)
            request.Credentials = nc

            headerItems(0) = request.Method
            headerItems(1) = "/cgi-bin/acts/personnel.cgi"
            headerItems(2) = m_sIPAddress
            headerItems(3) = request.UserAgent
            headerItems(4) = request.Accept
            headerItems(5) = "en-US, en;q=0.5"
            headerItems(6) = "gzip, deflate"
            headerItems(7) = request.Referer
            headerItems(8) = "keep-alive"
            headerItems(9) = request.ContentType

            Dim requestStream As Stream = request.GetRequestStream()

            ' The {0} placeholder sits right after "valid=", so the targ fields are spliced in
            ' there and "valid" itself is sent empty.
            Dim requestedQuery As String = "curp=1&serialno=&cardid=&pname=&company=&valid={0}&action=Delete+Checked"
            Dim targString As String = ""
            ' Entries are inserted without URL encoding, so callers must pass values that are
            ' already safe in a query string. For the list "12" and "34" the body reads
            ' "...&valid=&targ=12&targ=34&action=Delete+Checked"; an empty list sends no targ
            ' fields.
            For Each deleteParam In lstDeleteParameters
                targString = targString & "&targ=" & deleteParam
            Next

            requestedQuery = String.Format(requestedQuery, targString)

            Dim requestedQueryBytes As Byte() = Encoding.UTF8.GetBytes(requestedQuery)
            requestStream.Write(requestedQueryBytes, 0, requestedQueryBytes.Length)

            Dim response As HttpWebResponse = request.GetResponse()
            Dim reader As New StreamReader(response.GetResponseStream())
            requestStream.Close()

            returnValue = reader.ReadToEnd()
            ' Closing frees the connection for the next request (Mono does not on reading to the end).
            response.Close()

        Catch ex As Exception
            sErr = ex.Message
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Fills a fixed GET query for the reader's settings form and sends it through DownloadLists.
    ''' The array supplies placeholders 0 to 16 in order, from READER_NAME through UNLOCK_KEY, so it
    ''' needs at least 17 entries. Fewer entries make String.Format throw FormatException, which
    ''' happens outside any Try and reaches the caller.
    ''' </summary>
    Public Function SetSettings(sSettings() As String, Optional ByRef sErr As String = "")
        ' The values are inserted as given, so each entry must already be URL-encoded; the contact
        ' fields and DATA_PULLING are fixed in the template and cannot be changed through the
        ' array.
        Dim sPath As String = String.Format("/cgi-bin/genform.cgi?_CONF_=%2Ftag%2Fetc%2Facts.conf&READER_NAME={0}&ACTS_LEVEL={1}&ACTS_OPMODE={2}&ACTS_LOGMODE={3}&ACTS_RELMODE={4}&ACTS_INDMODE={5}&ACTS_BUZZMODE={6}&ACTS_OPENTIME={7}&ACTS_LOOP={8}&EXT_ANT_TYPE={9}&EXT_ANT_SUPPORT={10}&EXT_ANT_NAME={11}&EXT_ANT_LEVEL={12}&EXT_ANT_IP={13}&AUTO_PURGE={14}&VEND_REPORT={15}&DATA_PULLING=ON&UNLOCK_KEY={16}&COMPANY_NAME=%22Your+Company+Name%22&CONTACT_NAME=%22Supporter%22&CONTACT_ADDRESS=%22Your+Address%22&CONTACT_CITY=%22Your+City%22&CONTACT_STATE=%22Your+State%22&CONTACT_ZIP=%22Your+Zip+Code%22&CONTACT_COUNTRY=%22Your+Country%22&CONTACT_PHONE=%22Your+Phone%22&CONTACT_EMAIL=%22Your+Email%22&_SAVE_=Save+Settings", sSettings)

        ' The result is whatever page the reader returns for the save request, or "" with sErr
        ' set.
        Return DownloadLists(sPath, sErr)
    End Function

    ''' <summary>
    ''' Sends one fixed query to the same form handler for a different configuration file, with the
    ''' factory-defaults action; no member of this class feeds into it.
    ''' </summary>
    Public Function SetDefaults(Optional ByRef sErr As String = "") As String
        Return DownloadLists("/cgi-bin/genform.cgi?_CONF_=%2Ftag%2Fetc%2Ftagd.conf&CARRIER1=ON&CARRIER2=OFF&READ_LEVEL1=100&READ_LEVEL2=100&EPC_SINGLE=OFF&EPC_CHMASK=F&EPC_EMULATION=NONE&EPC_MEMBANK=EPCSMID&EPC_CUSTFMT=&EPC_SESSION=0&EPC_TARGET=A&EPC_Q=-1&EPC_SELECT=*&EPC_ONTIME=250&EPC_OFFTIME=0&EPC_RANDTIME=ON&FILTER_TYPE=ONCE&FILTER_TIMEOUT=60000&READ_BEEP=OFF&READ_BLINK=OFF&BLINK_COLOR=GREEN&BLINK_DURATION=200&INPUT1_DEBOUNCE=ON&INPUT2_DEBOUNCE=ON&INPUT3_DEBOUNCE=ON&watchdog=ON&_FDEF_=Factory+Defaults", sErr)
    End Function

    ''' <summary>
    ''' Scans a settings page line by line and returns, for each requested field name found, its
    ''' value list. A text field gives one value. A select list gives every option's text, with the
    ''' chosen option marked by "&lt;selected&gt;" appended. A name that appears twice makes
    ''' Dictionary.Add throw ArgumentException.
    ''' </summary>
    Public Function ParseSettings(sSettings As String, SettingsToFind() As String) As Dictionary(Of String, String())
        ' Splitting on LF alone leaves any CR at the end of each line; the parsing below searches
        ' for markers, so the trailing CR does not matter.
        Dim acSplitString() As String = sSettings.Split(vbLf)

        Dim dictValues As New Dictionary(Of String, String())

        Dim lstOptions As New List(Of String)
        Dim sFindValue As String = ""
        Dim sValue As String = ""
        Dim sOption = ""
        ' Parser state carried between lines: False means the parser is looking for a field line,
        ' True means it is collecting option lines for sOption.
        Dim bIsSelect As Boolean = False
        Dim saValues(0) As String

        ' When the page ends while a select is still open, its collected options are never added
        ' to the dictionary.
        For a = 0 To acSplitString.Length - 1
            Dim sCurrentSetting As String = acSplitString(a)
            Dim acCharArray() As Char = sCurrentSetting.ToCharArray()
            Dim iSearchIndex As Integer = 0

            If bIsSelect = False Then
                ' A field line must contain both "<td>" and "name=" on the same line; fields whose
                ' markup spans several lines are not detected.
                If sCurrentSetting.Contains("<td>") And sCurrentSetting.Contains("name=") Then
                    iSearchIndex = 0
                    lstOptions.Clear()
                    saValues = Nothing

                    sFindValue = "name="
                    Dim iStringIndex As Integer = 0
                    Dim iFinalIndex As Integer = 0
                    Dim iSingleQuoteCount As Integer = 0

                    ' The index lands on the character just after "name=", which is expected to be
                    ' the opening single quote; the loop then finds the closing quote as the
                    ' second quote counted.
                    iStringIndex = sCurrentSetting.IndexOf(sFindValue) + sFindValue.Length

                    ' For the line <td><input name='ACTS_LEVEL' value='50'> the first quote is at
                    ' iStringIndex and the second closes the name, so iFinalIndex points at that
                    ' second quote.
                    For x = iStringIndex To acCharArray.Length - 1
                        If CStr(acCharArray(x)) = "'" Then
                            iSingleQuoteCount = iSingleQuoteCount + 1
                        End If

                        If iSingleQuoteCount = 2 Then
                            iFinalIndex = x
                            Exit For
                        End If
                    Next

                    ' The text strictly between the two quotes is taken. If no second quote
                    ' exists, iFinalIndex stays 0, the length goes negative, and Substring throws
                    ' to the caller.
                    sOption = sCurrentSetting.Substring(iStringIndex + 1, iFinalIndex - iStringIndex - 1)

                    ' Only names listed in SettingsToFind are recorded; other fields are skipped
                    ' without changing state.
                    For y = 0 To SettingsToFind.Length - 1
                        If SettingsToFind(y) = sOption Then
                            sFindValue = "value="
                            ' The presence test looks only after the name, but the value is then
                            ' located from the first "value=" anywhere in the line; in the example
                            ' it yields "50".
                            If sCurrentSetting.Substring(iFinalIndex).Contains(sFindValue) Then
                                iSingleQuoteCount = 0
                                iStringIndex = sCurrentSetting.IndexOf(sFindValue) + sFindValue.Length
                                For x = iStringIndex To acCharArray.Length - 1
                                    If CStr(acCharArray(x)) = "'" Then
                                        iSingleQuoteCount = iSingleQuoteCount + 1
                                    End If

                                    If iSingleQuoteCount = 2 Then
                                        iFinalIndex = x
                                        Exit For
                                    End If
                                Next
                                sValue = sCurrentSetting.Substring(iStringIndex + 1, iFinalIndex - iStringIndex - 1)

                                ' ReDim creates a new array, so each dictionary entry keeps its
                                ' own array instead of sharing saValues.
                                ReDim saValues(0)
                                saValues(0) = sValue
                                dictValues.Add(sOption, saValues)
                            Else
                                ' A matching name with no value attribute is taken as the start of
                                ' a select list; following lines are then read as options until a
                                ' line without "option value=" appears.
                                bIsSelect = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            Else
                iSearchIndex = iSearchIndex + 1
                ' Only lines containing exactly "option value=" count as options; the first line
                ' without it ends the list.
                sFindValue = "option value="

                If sCurrentSetting.Contains(sFindValue) Then
                    Dim iStringIndex As Integer
                    Dim iFinalIndex As Integer
                    Dim iTagCount As Integer

                    ' The search starts after "option value=" and looks for angle brackets rather
                    ' than quotes: the first '<' or '>' marks the start and the next one marks the
                    ' end of the display text.
                    iStringIndex = sCurrentSetting.IndexOf(sFindValue) + sFindValue.Length
                    iTagCount = 0
                    ' For <option value='1' selected>Standard</option> the first bracket is the
                    ' '>' after selected and the second is the '<' of the closing tag, so the text
                    ' is "Standard".
                    For x = iStringIndex To acCharArray.Length - 1
                        If CStr(acCharArray(x)) = "<" Or CStr(acCharArray(x)) = ">" Then
                            iTagCount = iTagCount + 1
                            If iTagCount = 1 Then
                                iStringIndex = x
                            End If
                        End If

                        If iTagCount = 2 Then
                            iFinalIndex = x
                            Exit For
                        End If
                    Next
                    sValue = sCurrentSetting.Substring(iStringIndex + 1, iFinalIndex - iStringIndex - 1)
                    ' The marker is appended to the display text, so the example becomes
                    ' "Standard<selected>". Callers strip or test this suffix to find the current
                    ' choice.
                    If sCurrentSetting.Contains("selected>") Then
                        sValue = sValue & "<selected>"
                    End If
                    lstOptions.Add(sValue)
                Else
                    ' With no options collected, the bound is -1, which gives an empty array, so
                    ' the name is still stored, just with no values.
                    ReDim saValues(lstOptions.Count - 1)

                    For x = 0 To lstOptions.Count - 1
                        saValues(x) = lstOptions.Item(x)
                    Next

                    ' The terminating line itself is not re-examined as a field line, so a new
                    ' field on that same line would be missed.
                    dictValues.Add(sOption, saValues)
                    bIsSelect = False
                End If
            End If
        Next

        ' Names that were requested but never found are simply absent; callers must check
        ' ContainsKey before indexing.
        Return dictValues
    End Function
End Class
