' Tests the XPressReports helpers that need Windows Forms: the date-range combo box, the report
' wizard and the custom-report form, the settings text and the zoom coordinate conversions.
' DisplayFixture makes sure an X display exists before any form is created. ReportsFixture
' supplies an initialized XPressReports whose reports the wizard lists. The wizard is held in a
' global, so each test closes g_frmReportWiz in a Finally to leave no form open for the next test.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Ralvaria.Forms

''' <summary>
''' Windows Forms under Mono needs an X display: without one, an Xvfb of its own is started on a
''' free display number and stopped at the end.
''' </summary>
Public Class DisplayFixture
    Implements IDisposable

    Private m_xvfb As Process = Nothing

    Public Sub New()
        ' Off Mono, or with DISPLAY already set, nothing is started and Dispose has nothing to
        ' stop.
        If Type.GetType("Mono.Runtime") Is Nothing OrElse Environment.GetEnvironmentVariable("DISPLAY") <> "" Then Exit Sub
        Dim n As Integer = 70
        ' A lock file under /tmp marks a display number in use; the search starts at 70 and takes
        ' the first free number.
        While File.Exists("/tmp/.X" & n & "-lock")
            n += 1
        End While
        m_xvfb = Process.Start(New ProcessStartInfo("Xvfb", ":" & n & " -screen 0 1024x768x24 -nolisten tcp") With {.UseShellExecute = False})
        Dim sw As Stopwatch = Stopwatch.StartNew
        ' The socket file appears once the server accepts clients; after ten seconds DISPLAY is
        ' set anyway, so a slow start shows up as a form failure.
        While Not File.Exists("/tmp/.X11-unix/X" & n) AndAlso sw.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(100)
        End While
        Environment.SetEnvironmentVariable("DISPLAY", ":" & n)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only a server that this fixture started is killed.
        If m_xvfb IsNot Nothing AndAlso Not m_xvfb.HasExited Then m_xvfb.Kill()
    End Sub
End Class

Public Class ProgramTests
    Implements IClassFixture(Of DisplayFixture), IClassFixture(Of ReportsFixture)

    Private ReadOnly f As ReportsFixture

    ''' <summary>
    ''' display is unused here but asked for so that xUnit sets up the X display before any form is
    ''' made.
    ''' </summary>
    Public Sub New(display As DisplayFixture, fixture As ReportsFixture)
        f = fixture
    End Sub

    <Fact>
    Public Sub FillDateSelectorSelectsEachRangeAndNothingForANegativeOne()
        Dim cbo As New ComboBox
        For Each range As DATE_RANGES In [Enum].GetValues(GetType(DATE_RANGES))
            FillDateSelector(cbo, range)
            ' The count stays 8 on every pass, so each call refills the list rather than adding to
            ' it.
            Assert.Equal(8, cbo.Items.Count)
            Assert.Equal(CInt(range), CType(cbo.SelectedItem, ItemWithID).ID)
        Next
        ' A value outside the enum leaves nothing selected.
        FillDateSelector(cbo, CType(-1, DATE_RANGES))
        Assert.Null(cbo.SelectedItem)
    End Sub

    <Fact>
    Public Sub ShowXPressReportsListsOnlyTheFilteredReportsOfTheCallersXpr()
        Dim sErr As String = ""
        Assert.True(ShowXPressReports(f.Xpr, "2", "", sErr), sErr)
        Try
            Dim lst As ListBox = g_frmReportWiz.Controls.OfType(Of ListBox).First
            Assert.Equal({2}, lst.Items.Cast(Of ItemWithID).Select(Function(i) i.ID).ToArray)
        Finally
            g_frmReportWiz.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ANewReportSavedByItsFormIsListedByTheWizard()
        Dim sErr As String = ""
        Assert.True(ShowXPressReports(f.Xpr, "", "", sErr), sErr)
        Try
            ShowFormCustomReports(-1)
            ' The last text box takes the report name and the first button saves; the open
            ' wizard's list then shows the new report.
            g_frmCustomReports.Controls.OfType(Of TextBox).Last.Text = "Saved Report"
            g_frmCustomReports.Controls.OfType(Of Button).First.PerformClick()
            Dim lst As ListBox = g_frmReportWiz.Controls.OfType(Of ListBox).First
            Assert.Contains("Saved Report", lst.Items.Cast(Of ItemWithID).Select(Function(i) i.Text))
        Finally
            g_frmReportWiz.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SettingsToStringHoldsTheConnectionSettings()
        Global.XPressReports.My.MySettings.Default.ConnectionString = "Data Source=reports.db"
        Global.XPressReports.My.MySettings.Default.ConnectionType = "Sqlite"
        Dim s As String = SettingsToString()
        Assert.Contains("Connection String:Data Source=reports.db", s)
        Assert.Contains("Connection Type:Sqlite", s)
    End Sub

    <Fact>
    Public Sub ZoomConversionsScaleXByTheWidthAndYByTheHeight()
        ' The width doubles from 400 to 800 while the height stays at 300, so x scales by 2 and y
        ' by 1: (200, 150) becomes (400, 150), and a rectangle's X and Width double while its Y
        ' and Height stay.
        Dim ii As New ImageInformation With {.iWidth = 400, .iHeight = 300, .iZoomedWidth = 800, .iZoomedHeight = 300, .iCurrentZoomFactor = 100}
        Dim x, y As Integer
        ii.ConvertXYToZoomed(200, 150, x, y)
        Assert.Equal({400, 150}, {x, y})
        ii.ConvertZoomedToXY(400, 150, x, y)
        Assert.Equal({200, 150}, {x, y})
        Assert.Equal(New PointF(400, 150), ii.ConvertPointToZoomed(New PointF(200, 150)))
        Assert.Equal(New PointF(200, 150), ii.ConvertZoomedToPoint(New PointF(400, 150)))
        Assert.Equal(New Rectangle(20, 30, 200, 60), ii.ConvertRectToZoomed(New Rectangle(10, 30, 100, 60)))
        Assert.Equal(New Rectangle(10, 30, 100, 60), ii.ConvertZoomedToRect(New Rectangle(20, 30, 200, 60)))
        ' Without a zoom the coordinates pass through.
        ii.iCurrentZoomFactor = 0
        ' A zoom factor of 0 is taken as no zoom, even though the zoomed sizes still differ.
        ii.ConvertXYToZoomed(200, 150, x, y)
        Assert.Equal({200, 150}, {x, y})
    End Sub
End Class
