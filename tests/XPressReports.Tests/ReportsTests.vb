' Tests setting up the reports database and generating reports, with XPressReports on SQLite files
' in a new temporary folder. ReportsFixture builds the application database, then runs
' InitializeXPressReports once with the default scripts. Every ReportsTests test shares that
' instance, so a test that changes state uses its own XPressReports or its own copy of a report.
' Report reads a report's row together with its file title and wraps it as an XPRReport in the
' chosen output mode, which GenerateReport renders into a byte array.
Imports System.IO
Imports System.Text
Imports Ralvaria.Forms
Imports Ralvaria.Utilities

''' <summary>
''' An application database (users, and badge_activities of 004's schema) and a reports database in a new folder; the
''' reports database is made by InitializeXPressReports from the default scripts.
''' </summary>
Public Class ReportsFixture
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "xpr_tests_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly AppConn As String, ReportsConn As String
    Public ReadOnly Xpr As New XPressReports
    Public ReadOnly CreatedNew As Boolean

    Public Sub New()
        Directory.CreateDirectory(Dir)
        AppConn = ApplicationDb(Dir)
        ReportsConn = "Data Source=" & Path.Combine(Dir, "reports.db")
        ' CreatedNew is set by this first initialization and checked by the first test.
        Assert.True(Xpr.InitializeXPressReports(ReportsConn, "Sqlite", AppConn, "Sqlite", True, CreatedNew, ScriptPath("DefaultXPressReports.sql"), ScriptPath("DefaultXPressReportsReportFiles.sql"), "", ""))
    End Sub

    Public Function ScriptPath(ByVal sName As String) As String
        ' The name is appended as it is, with no separator added.
        Return GetApplicationExecutablePath() & sName
    End Function

    Public Function Report(ByVal sName As String, ByVal mode As OUTPUTMODES) As XPRReport
        ' Select filters the loaded table in memory, and indexing with (0) needs a report with
        ' exactly that name to exist.
        Dim dr As DataRow = Xpr.GetDataTableBySQL("SELECT r.*, f.title FROM xpr_reports r LEFT JOIN xpr_report_files f ON f.id = r.report_file_id").Select("name = '" & sName & "'")(0)
        ' Each call builds a new XPRReport, so the output mode and SQL can be changed without
        ' touching the fixture or other tests.
        Return New XPRReport(dr) With {.report_file_type = mode}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' A failed delete is ignored, so disposal never throws.
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub
End Class

Public Class ReportsTests
    Implements IClassFixture(Of ReportsFixture)

    Private ReadOnly f As ReportsFixture

    Public Sub New(fixture As ReportsFixture)
        f = fixture
    End Sub

    <Fact>
    Public Sub InitializeCreatesTheReportsDatabaseOnceFromTheScripts()
        ' The fixture's start ran the scripts, which leave two reports.
        Assert.True(f.CreatedNew)
        Assert.Equal(2, f.Xpr.GetDataTableBySQL("SELECT id FROM xpr_reports").Rows.Count)
        ' A second start finds the tables and runs no script again.
        Dim xpr As New XPressReports, bNew As Boolean = False, sErr As String = ""
        ' A fresh instance on the same files reports bNew False, and the count staying at 2 shows
        ' no seed rows were added a second time.
        Assert.True(xpr.InitializeXPressReports(f.ReportsConn, "Sqlite", f.AppConn, "Sqlite", True, bNew, f.ScriptPath("DefaultXPressReports.sql"), f.ScriptPath("DefaultXPressReportsReportFiles.sql"), "", sErr))
        Assert.False(bNew)
        Assert.Equal(2, xpr.GetDataTableBySQL("SELECT id FROM xpr_reports").Rows.Count)
    End Sub

    <Fact>
    Public Sub InitializeFailsWithTheErrorOfABadConnectionOrScript()
        Dim xpr As New XPressReports, bNew As Boolean = False, sErr As String = ""
        ' A database in a folder that doesn't exist can't be opened; the call returns False with
        ' the error text in sErr.
        Assert.False(xpr.InitializeXPressReports("Data Source=" & Path.Combine(f.Dir, "no", "such", "dir.db"), "Sqlite", f.AppConn, "Sqlite", True, bNew, f.ScriptPath("DefaultXPressReports.sql"), f.ScriptPath("DefaultXPressReportsReportFiles.sql"), "", sErr))
        Assert.NotEqual("", sErr)
        sErr = ""
        ' With a new database but a missing script, the error names the script and bNew stays
        ' False.
        Assert.False(xpr.InitializeXPressReports("Data Source=" & Path.Combine(f.Dir, "other.db"), "Sqlite", f.AppConn, "Sqlite", True, bNew, Path.Combine(f.Dir, "missing.sql"), "", "", sErr))
        Assert.Contains("missing.sql", sErr)
        Assert.False(bNew)
    End Sub

    <Fact>
    Public Sub GenerateReportWritesTheRowsOfItsQueryAsCsv()
        Dim b As Byte() = Nothing, sErr As String = ""
        Assert.True(f.Xpr.GenerateReport(f.Report("User List", OUTPUTMODES.CSV), New XPRReportValues, GenerationModes.Save, b, "", False, sErr))
        ' The CSV starts with a header of column names and ends each row with a line break, so
        ' splitting leaves a trailing empty string.
        Assert.Equal({"id,first_name,last_name", "1,Ada,Lovelace", "2,Alan,Turing", ""}, Encoding.UTF8.GetString(b).Split({vbCrLf, vbLf}, StringSplitOptions.None))
        ' The date range reaches the query: only today's activity, its comma quoted.
        Dim rv As New XPRReportValues
        rv.SetDateRange(DATE_RANGES.TODAY)
        Assert.True(f.Xpr.GenerateReport(f.Report("Activity by Date", OUTPUTMODES.CSV), rv, GenerationModes.Save, b, "", False, sErr))
        ' After trimming there is the header plus one row, so only one activity falls in today's
        ' range.
        Dim lines As String() = Encoding.UTF8.GetString(b).Trim.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.Equal(2, lines.Length)
        ' A field holding a comma is wrapped in double quotes.
        Assert.EndsWith(",Ada,Lovelace,""Entry, Gate A""", lines(1))
    End Sub

    <Fact>
    Public Sub GenerateReportWritesPdfAndExcelFiles()
        Dim b As Byte() = Nothing, sErr As String = ""
        Assert.True(f.Xpr.GenerateReport(f.Report("User List", OUTPUTMODES.PDF), New XPRReportValues, GenerationModes.Save, b, "", False, sErr), sErr)
        ' The formats are checked only by their file signatures: %PDF- for PDF, and PK, the zip
        ' header, for the Excel workbook.
        Assert.StartsWith("%PDF-", Encoding.ASCII.GetString(b, 0, 5))
        Assert.True(f.Xpr.GenerateReport(f.Report("User List", OUTPUTMODES.EXCEL), New XPRReportValues, GenerationModes.Save, b, "", False, sErr), sErr)
        Assert.Equal("PK", Encoding.ASCII.GetString(b, 0, 2))
    End Sub

    <Fact>
    Public Sub GenerateReportWithoutRowsIsEmptyUnlessSendEmptyAndFailsOnBadSql()
        ' A custom range with no activity in it, so the query returns no rows.
        Dim rv As New XPRReportValues With {.start_date = #1/1/2000#, .end_date = #1/2/2000#}
        rv.SetDateRange(DATE_RANGES.CUSTOM)
        Dim b As Byte() = Nothing, sErr As String = ""
        Assert.True(f.Xpr.GenerateReport(f.Report("Activity by Date", OUTPUTMODES.CSV), rv, GenerationModes.Save, b, "", False, sErr))
        ' With the flag False, an empty result gives zero bytes, not even a header.
        Assert.Empty(b)
        Assert.True(f.Xpr.GenerateReport(f.Report("Activity by Date", OUTPUTMODES.CSV), rv, GenerationModes.Save, b, "", True, sErr))
        ' With the flag True, the header is still written.
        Assert.Equal("activity_time,first_name,last_name,description", Encoding.UTF8.GetString(b).Trim)
        Dim bad As XPRReport = f.Report("User List", OUTPUTMODES.CSV)
        bad.report_sql = "SELECT * FROM no_such_table"
        Assert.False(f.Xpr.GenerateReport(bad, rv, GenerationModes.Save, b, "", True, sErr))
        ' The database's error text, which names the table, comes back in sErr and the call
        ' returns False.
        Assert.Contains("no_such_table", sErr)
    End Sub
End Class
