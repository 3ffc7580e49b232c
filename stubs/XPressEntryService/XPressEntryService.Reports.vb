' Stands in for the XPressEntry service (not rebuilt): as the service does at start, it starts 014's XPressReports
' service host and scheduled reports, over a reports database (made from the default scripts beside the program)
' with the service's own database as the application database; e-mailed reports go through its SMTP settings.
Imports System.Security.Cryptography.X509Certificates
Imports Ralvaria.Utilities.Logging
Imports XPressReports

Partial Public Class XPressEntryService
    Public Shared m_reports As cXPressReportsServiceHost
    Private Shared m_scheduledReports As cScheduledReportProcessor

    ''' <summary>Options: --reports-port (29998), --reports-db (xpressreports.db beside the store).</summary>
    Public Shared Sub StartReports(logger As WriteLogDelegate, sAppConn As String, opts As Dictionary(Of String, String), cert As X509Certificate2)
        Dim sPort As String = If(opts.ContainsKey("reports-port"), opts("reports-port"), "29998"), sErr As String = ""
        Dim sDb As String = If(opts.ContainsKey("reports-db"), opts("reports-db"), Path.Combine(Path.GetDirectoryName(Path.GetFullPath(opts("db"))), "xpressreports.db"))
        m_reports = New cXPressReportsServiceHost(logger)
        If m_settings.SSMTPServer <> "" Then m_reports.SmtpServer = m_settings.SSMTPServer
        If Val(m_settings.SSMTPPort) > 0 Then m_reports.SmtpPort = CInt(Val(m_settings.SSMTPPort))
        If m_settings.SSMTPFrom <> "" Then m_reports.SmtpFrom = m_settings.SSMTPFrom
        Dim sDir As String = GetApplicationExecutablePath()
        If Not m_reports.InitializeXPressReports("Data Source=" & sDb, "Sqlite", sAppConn, "Sqlite", True, False, sDir & "DefaultXPressReports.sql", sDir & "DefaultXPressReportsReportFiles.sql", "", sErr) Then
            logger("XPressReports: " & sErr, LOG_TYPE.Err, LOG_SOURCE.Reports)
            Return
        End If
        ' The processor reads its schedule before the host opens: Mono's ServiceHost.Open leaves an ambient transaction on this thread.
        m_scheduledReports = New cScheduledReportProcessor(logger, m_reports)
        m_reports.StartServiceHost(CInt(sPort), cert)
    End Sub
End Class
