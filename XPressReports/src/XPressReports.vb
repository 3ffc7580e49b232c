' Implements the reports API in two modes chosen by the constructor. In local mode
' InitializeXPressReports must run first: it opens the reports database (reports, schedules and
' holidays) and the application database that report queries run against, and can create the
' reports tables from scripts. In remote mode every public method forwards to a net.tcp channel
' with transport security, and a bearer token is fetched from an HTTPS login endpoint and handed
' to the endpoint behavior. GenerateReport queries the application database, builds a CSV, Excel
' or PDF file and can mail it through SendEmailReport's SMTP settings.
Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports Ralvaria.Authentication
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

''' <summary>
''' The reports API. New() works on the databases that InitializeXPressReports connects; the remote
''' constructor makes every call through the XPressReports service instead.
''' </summary>
Public Class XPressReports
    Implements IXPressReports

    ''' <summary>
    ''' Optional; Log does nothing while it is Nothing.
    ''' </summary>
    Protected m_Logger As WriteLogDelegate = Nothing
    ''' <summary>
    ''' Reports database: xpr_reports, xpr_scheduled_reports and xpr_holidays are read and written
    ''' here.
    ''' </summary>
    Private m_db As cDb = Nothing
    ''' <summary>
    ''' Application database; only GenerateReport runs queries on it.
    ''' </summary>
    Private m_appDb As cDb = Nothing
    ''' <summary>
    ''' Kept only to be returned by ConnectionString and ReturnConnectionStringFromAppDB.
    ''' </summary>
    Private m_sConn As String = "", m_sAppConn As String = ""

    ''' <summary>
    ''' When set, each public API method forwards to it and never touches the local databases.
    ''' </summary>
    Private m_remote As IXPressReports = Nothing
    Private m_sAuthURL As String = "", m_sUser As String = "", m_sPassword As String = "", m_sClientName As String = ""
    Private m_bValidateCert As Boolean = False
    ''' <summary>
    ''' Empty until GetToken obtains one, then reused for the life of the object.
    ''' </summary>
    Private m_sToken As String = ""

    ''' <summary>SMTP server the e-mailed reports are sent through.</summary>
    Public SmtpServer As String = "localhost", SmtpPort As Integer = 25, SmtpFrom As String = "xpressreports@localhost"
    ''' <summary>
    ''' With SmtpUser empty the client sends without credentials.
    ''' </summary>
    Public SmtpUser As String = "", SmtpPassword As String = "", SmtpSSL As Boolean = False

    ''' <summary>
    ''' Local mode: m_remote stays Nothing, so calls use the databases opened by
    ''' InitializeXPressReports.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal sHost As String, ByVal iPort As Integer, ByVal iAuthPort As Integer, ByVal sUser As String, ByVal sPassword As String,
                   ByVal sExeName As String, ByVal bValidateCert As Boolean, ByVal sCertIdentity As String, ByVal logger As WriteLogDelegate,
                   ByVal bUseWindowsAuth As Boolean)
        m_Logger = logger
        m_sAuthURL = "https://" & sHost & ":" & iAuthPort & "/auth/initiate"
        m_sUser = sUser : m_sPassword = sPassword : m_sClientName = sExeName : m_bValidateCert = bValidateCert
        ' The DNS identity is the name the client expects the service's certificate to carry.
        Dim address As New EndpointAddress(New Uri(BuildEndpointURL(sHost, iPort)), EndpointIdentity.CreateDnsIdentity(sCertIdentity))
        Dim factory As New ChannelFactory(Of IXPressReports)(BuildBinding(bUseWindowsAuth), address)
        If Not bValidateCert Then factory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = System.ServiceModel.Security.X509CertificateValidationMode.None
        ' The behavior receives GetToken as a delegate rather than a token value.
        factory.Endpoint.Behaviors.Add(New JwtEndpointBehavior(AddressOf GetToken))
        m_remote = factory.CreateChannel()
    End Sub

    ''' <summary>
    ''' Report files and tables travel as single messages, so size and array/string quotas are
    ''' raised to Integer.MaxValue; the 10-minute timeouts leave room for slow report generation.
    ''' </summary>
    Public Shared Function BuildBinding(ByVal bUseWindowsAuth As Boolean) As Binding
        Dim binding As New NetTcpBinding(SecurityMode.Transport)
        ' Windows credentials only when asked for; otherwise the transport carries no client
        ' credential.
        binding.Security.Transport.ClientCredentialType = If(bUseWindowsAuth, TcpClientCredentialType.Windows, TcpClientCredentialType.None)
        binding.MaxReceivedMessageSize = Integer.MaxValue
        binding.ReaderQuotas.MaxArrayLength = Integer.MaxValue
        binding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
        binding.SendTimeout = TimeSpan.FromMinutes(10)
        binding.ReceiveTimeout = TimeSpan.FromMinutes(10)
        Return binding
    End Function

    Public Shared Function BuildEndpointURL(ByVal sHost As String, ByVal iPort As Integer) As String
        Return "net.tcp://" & sHost & ":" & iPort & "/XPressReports"
    End Function

    Private Sub Log(ByVal sMsg As String, ByVal iType As LOG_TYPE)
        If m_Logger IsNot Nothing Then m_Logger(sMsg, iType, LOG_SOURCE.Reports)
    End Sub

    ''' <summary>
    ''' The service's token for the user and password, asked for once at the authentication port
    ''' (password grant) and kept.
    ''' </summary>
    Private Function GetToken() As String
        ' No request is made while a token is cached or when no user is set, so with an empty user
        ' the result is "".
        If m_sToken = "" AndAlso m_sUser <> "" Then
            ' A password-grant request, posted as a JSON body.
            Dim req As New OAuthInitiateRequest With {.grant_type = "password", .username = m_sUser, .password = m_sPassword, .client_id = m_sClientName}
            Using wc As New WebClient
                If Not m_bValidateCert Then ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) True
                wc.Headers(HttpRequestHeader.ContentType) = "application/json"
                Dim res As LoginResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of LoginResult)(wc.UploadString(m_sAuthURL, Newtonsoft.Json.JsonConvert.SerializeObject(req)))
                ' A missing or unsuccessful result throws, carrying the server's error message or
                ' "Login failed" when there is none.
                If res Is Nothing OrElse Not res.Success Then Throw New System.ServiceModel.Security.SecurityAccessDeniedException(If(res?.ErrorMessage, "Login failed"))
                m_sToken = res.AccessToken
            End Using
        End If
        Return m_sToken
    End Function

    Public Function InitializeXPressReports(ByVal sConn As String, ByVal sConnType As String, ByVal sAppConn As String, ByVal sAppConnType As String,
                                            ByVal bCreate As Boolean, ByRef create_new_db As Boolean, ByVal sReportsSQL As String, ByVal sReportsFileSQL As String,
                                            ByVal sCulture As String, ByRef sErr As String) As Boolean Implements IXPressReports.InitializeXPressReports
        ' Remote mode passes every argument through, including the ByRef create_new_db and sErr.
        If m_remote IsNot Nothing Then Return m_remote.InitializeXPressReports(sConn, sConnType, sAppConn, sAppConnType, bCreate, create_new_db, sReportsSQL, sReportsFileSQL, sCulture, sErr)
        Try
            ' Sets the culture on the calling thread only, which also sets the first day of the
            ' week used by SetDateRange on that thread.
            If Not String.IsNullOrEmpty(sCulture) Then Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(sCulture)
            m_db = New cDb(sConn, sConnType) : m_sConn = sConn
            ' The reports database is tested first; if it fails, the application database is never
            ' opened.
            If Not m_db.TestConnection(sErr) Then Return False
            m_appDb = New cDb(sAppConn, sAppConnType) : m_sAppConn = sAppConn
            If Not m_appDb.TestConnection(sErr) Then Return False
            ' The WHERE 1 = 0 probe returns no rows; a Nothing result is taken to mean xpr_reports
            ' is missing, so the scripts run only for a new database.
            If bCreate AndAlso m_db.GetDataTableBySQL("SELECT id FROM xpr_reports WHERE 1 = 0", Nothing, Nothing, "") Is Nothing Then
                ' The reports script runs before the file script, and a failure in the first skips
                ' the second.
                If Not RunSQLScript(sReportsSQL, sErr) OrElse Not RunSQLScript(sReportsFileSQL, sErr) Then Return False
                ' Only set here; otherwise create_new_db keeps whatever the caller passed in.
                create_new_db = True
                Log("XPressReports database created from " & sReportsSQL & " and " & sReportsFileSQL, LOG_TYPE.Info)
            End If
            Return True
        Catch ex As Exception
            sErr = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Runs each statement of a script; a statement ends with a semicolon at a line end.</summary>
    Private Function RunSQLScript(ByVal sFile As String, ByRef sErr As String) As Boolean
        ' A missing script fails before any statement runs.
        If Not File.Exists(sFile) Then
            sErr = "SQL script not found: " & sFile
            Return False
        End If
        ' Drops lines that hold only a "--" comment; a comment after code on the same line stays.
        Dim sText As String = Regex.Replace(File.ReadAllText(sFile), "^\s*--.*$", "", RegexOptions.Multiline)
        ' Splits at a semicolon followed by optional whitespace and then a line end or the end of
        ' text. "CREATE TABLE a (x INT);\nINSERT ...;" gives two statements, while "a;b" on one
        ' line stays whole. The semicolons are not sent.
        For Each sStatement As String In Regex.Split(sText, ";\s*(?:\r?\n|$)")
            ' Blank pieces, such as the text after the last semicolon, are skipped; a negative
            ' result from ExecuteNonQuery counts as failure.
            If sStatement.Trim <> "" AndAlso m_db.ExecuteNonQuery(sStatement, Nothing, sErr) < 0 Then
                ' Prefixes the script path so the error shows which file failed; statements
                ' already run are not undone.
                sErr = sFile & ": " & sErr
                Return False
            End If
        Next
        Return True
    End Function

    Public Function ConnectionString() As String Implements IXPressReports.ConnectionString
        If m_remote IsNot Nothing Then Return m_remote.ConnectionString()
        ' "" until InitializeXPressReports has run.
        Return m_sConn
    End Function

    Public Function ReturnConnectionStringFromAppDB() As String Implements IXPressReports.ReturnConnectionStringFromAppDB
        If m_remote IsNot Nothing Then Return m_remote.ReturnConnectionStringFromAppDB()
        Return m_sAppConn
    End Function

    Public Function GetDataTableBySQL(ByVal sSQL As String) As DataTable Implements IXPressReports.GetDataTableBySQL
        If m_remote IsNot Nothing Then Return m_remote.GetDataTableBySQL(sSQL)
        Dim sErr As String = ""
        ' Failures are logged and Nothing is returned to the caller.
        Dim dt As DataTable = m_db.GetDataTableBySQL(sSQL, Nothing, Nothing, sErr)
        If dt Is Nothing Then
            Log("GetDataTableBySQL: " & sErr, LOG_TYPE.Err)
        ElseIf dt.TableName = "" Then
            ' A DataTable without a name cannot be serialized, so unnamed results get "Table"
            ' before they go back through the service.
            dt.TableName = "Table"
        End If
        Return dt
    End Function

    Public Function LoadScheduledReport(ByVal iID As Integer) As ScheduledReport Implements IXPressReports.LoadScheduledReport
        If m_remote IsNot Nothing Then Return m_remote.LoadScheduledReport(iID)
        Dim sErr As String = ""
        Dim plist As New List(Of DbParameter) From {m_db.NewDbParameter("@id", DbType.Int32, iID)}
        ' Rows with deleted_at set are treated as not found.
        Dim dt As DataTable = m_db.GetDataTableBySQL("SELECT * FROM xpr_scheduled_reports WHERE id = @id AND deleted_at IS NULL", plist, Nothing, Nothing, sErr)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        ' The reports database is attached so UpdateStatus on this object can write back.
        Dim sr As New ScheduledReport(dt.Rows(0)) With {.m_db = m_db}
        plist = New List(Of DbParameter) From {m_db.NewDbParameter("@id", DbType.Int32, sr.report_id)}
        ' The left join keeps reports that have no report file; the title then falls back to the
        ' name.
        dt = m_db.GetDataTableBySQL("SELECT r.*, f.title FROM xpr_reports r LEFT JOIN xpr_report_files f ON f.id = r.report_file_id WHERE r.id = @id", plist, Nothing, Nothing, sErr)
        ' sr.report stays Nothing when the report row is missing.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then sr.report = New XPRReport(dt.Rows(0))
        If sr.apply_holidays Then
            ' Every row of xpr_holidays is loaded; none are filtered by date here.
            dt = m_db.GetDataTableBySQL("SELECT name, start_date, end_date FROM xpr_holidays", Nothing, Nothing, sErr)
            For Each dr As DataRow In dt.Rows
                sr.liHolidays.Add(New XPRHoliday With {.name = NullToString(dr("name"), ""), .start_date = CDate(dr("start_date")), .end_date = CDate(dr("end_date"))})
            Next
        End If
        Return sr
    End Function

    Public Function SaveReport(ByVal report As XPRReport, ByRef sErr As String) As Boolean Implements IXPressReports.SaveReport
        If m_remote IsNot Nothing Then Return m_remote.SaveReport(report, sErr)
        Dim plist As New List(Of DbParameter)
        plist.Add(m_db.NewDbParameter("@name", DbType.String, report.name))
        plist.Add(m_db.NewDbParameter("@description", DbType.String, report.description))
        plist.Add(m_db.NewDbParameter("@report_sql", DbType.String, report.report_sql))
        ' The enum is stored as its integer value.
        plist.Add(m_db.NewDbParameter("@report_file_type", DbType.Int32, CInt(report.report_file_type)))
        plist.Add(m_db.NewDbParameter("@id", DbType.Int32, report.id))
        ' -1 inserts a new row; any other id updates that row. Either way, True means at least one
        ' row was affected.
        If report.id = -1 Then
            Return m_db.ExecuteNonQuery("INSERT INTO xpr_reports (name, description, report_sql, report_file_type) VALUES (@name, @description, @report_sql, @report_file_type)", plist, sErr) > 0
        End If
        Return m_db.ExecuteNonQuery("UPDATE xpr_reports SET name = @name, description = @description, report_sql = @report_sql, report_file_type = @report_file_type WHERE id = @id", plist, sErr) > 0
    End Function

    Public Function GenerateReport(ByVal report As XPRReport, ByVal rv As XPRReportValues, ByVal iMode As GenerationModes, ByRef bReport As Byte(),
                                   ByVal sAlertData As String, ByVal bSendEmpty As Boolean, ByRef sErr As String) As Boolean Implements IXPressReports.GenerateReport
        If m_remote IsNot Nothing Then Return m_remote.GenerateReport(report, rv, iMode, bReport, sAlertData, bSendEmpty, sErr)
        Try
            Dim plist As New List(Of DbParameter)
            ' Parameters are added only when the SQL names them, so "... WHERE at >= @start_date
            ' AND at < @end_date" gets both; end_date is exclusive.
            If report.report_sql.Contains("@start_date") Then plist.Add(m_appDb.NewDbParameter("@start_date", DbType.DateTime, rv.start_date))
            If report.report_sql.Contains("@end_date") Then plist.Add(m_appDb.NewDbParameter("@end_date", DbType.DateTime, rv.end_date))
            Dim dt As DataTable = m_appDb.GetDataTableBySQL(report.report_sql, plist, Nothing, Nothing, sErr)
            ' sErr has already been filled by the failed query.
            If dt Is Nothing Then Return False
            If dt.Rows.Count = 0 AndAlso Not bSendEmpty Then
                ' An empty result without bSendEmpty still succeeds, with a zero-length file and
                ' no mail.
                bReport = New Byte() {}
                Return True
            End If
            ' Any type other than CSV or EXCEL produces a PDF.
            Select Case report.report_file_type
                Case OUTPUTMODES.CSV : bReport = BuildCSV(dt)
                Case OUTPUTMODES.EXCEL : bReport = BuildExcel(dt, report.title)
                Case Else : bReport = BuildPDF(dt, report.title, rv)
            End Select
            If Not String.IsNullOrEmpty(sAlertData) Then
                ' MULTI: the file goes to every address of the alert data.
                Dim sFile As String = Path.Combine(Path.GetTempPath, report.name & XPRReport.FileExtension(report.report_file_type))
                ' The file is named after the report in the temp folder, so runs of the same
                ' report reuse the same file name.
                File.WriteAllBytes(sFile, bReport)
                ' Addresses may be separated by ";" or ",", and empty entries are ignored; "x; y,"
                ' gives two sends.
                For Each sTo As String In sAlertData.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                    ' Stops at the first address that fails; addresses already sent are not
                    ' recalled.
                    If Not SendEmailReport(sTo.Trim, report.name, "", sFile, True, sErr) Then Return False
                Next
            End If
            Return True
        Catch ex As Exception
            sErr = ex.Message
            ' The full exception, with its stack, goes to the log, while only the message goes
            ' back in sErr.
            Log("GenerateReport " & report.name & ": " & ex.ToString, LOG_TYPE.Err)
            Return False
        End Try
    End Function

    Public Function SendEmailReport(ByVal sTo As String, ByVal sSubject As String, ByVal sBody As String, ByVal sFile As String, ByVal bHTML As Boolean, ByRef sErr As String) As Boolean Implements IXPressReports.SendEmailReport
        If m_remote IsNot Nothing Then Return m_remote.SendEmailReport(sTo, sSubject, sBody, sFile, bHTML, sErr)
        Try
            ' Disposing the message also releases the attachment's file.
            Using msg As New Mail.MailMessage(SmtpFrom, sTo, sSubject, sBody), client As New Mail.SmtpClient(SmtpServer, SmtpPort)
                msg.IsBodyHtml = bHTML
                ' With no file path the mail is sent without an attachment.
                If Not String.IsNullOrEmpty(sFile) Then msg.Attachments.Add(New Mail.Attachment(sFile))
                client.EnableSsl = SmtpSSL
                If SmtpUser <> "" Then client.Credentials = New NetworkCredential(SmtpUser, SmtpPassword)
                client.Send(msg)
            End Using
            Return True
        Catch ex As Exception
            ' Any failure, from an invalid address to an SMTP error, becomes False with this
            ' message.
            sErr = "Failed to e-mail the report to " & sTo & ": " & ex.Message
            Return False
        End Try
    End Function
End Class

Public Module modApplicationPath
    ''' <summary>The folder of the running executable, ending with a path separator.</summary>
    Public Function GetApplicationExecutablePath() As String
        ' Trims a trailing separator before adding one, so the result always ends with exactly
        ' one.
        Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Function
End Module
