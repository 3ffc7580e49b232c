' Holds the report application's start-up code and shared state. ImageInformation keeps an
' original image and a scaled copy, and maps points and rectangles between their coordinate
' spaces. modXPressReports runs the standalone start-up: it migrates user settings, checks or
' prompts for connection settings, builds the global IXPressReports locally or against a remote
' service, and runs the report wizard as the main form. Host applications reach the same globals
' through ShowXPressReports, and the ShowForm helpers keep one instance per form and reshow it.
Imports System.Data.SqlClient
Imports Ralvaria.Forms
Imports Ralvaria.Utilities
Imports Ralvaria.Controls
Imports Ralvaria.Utilities.Logging
Imports System.Windows
Imports System.Runtime.InteropServices

''' <summary>
''' Each conversion scales by the ratio of zoomed to original size on each axis, and an
''' iCurrentZoomFactor of 0 passes coordinates through unchanged. With a non-zero factor the ratios
''' divide by the stored sizes, so SetOriginalImage and a zoom must have run first to make those
''' sizes non-zero.
''' </summary>
Public Class ImageInformation
    Public iHeight As Integer = 0
    Public iWidth As Integer = 0

    Public iZoomedHeight As Integer = 0
    Public iZoomedWidth As Integer = 0

    Public iOriginX As Integer = 0
    Public iOriginY As Integer = 0

    Public dUomPerPixel As Double = 0
    Public sUnitOfMeasure As String = ""
    Public iCurrentZoomFactor As Integer = 0

    Public iImageID As Integer = -1
    Public sImageDescription As String = ""

    Private m_rectRef As Rectangle = New Rectangle

    Public Property rectRef() As System.Drawing.Rectangle

        Get
            Return m_rectRef
        End Get
        Set(ByVal Value As System.Drawing.Rectangle)
            m_rectRef = Value
        End Set
    End Property

    Public imgImageImageOriginal As System.Drawing.Image = Nothing
    Public imgImageZoomed As System.Drawing.Image = Nothing

    Public Sub SetOriginalImage(ByVal imgOriginal As System.Drawing.Image)
        Me.imgImageImageOriginal = imgOriginal
        Me.iHeight = imgOriginal.Height
        Me.iWidth = imgOriginal.Width
    End Sub


    Public Function GetOriginalImage() As System.Drawing.Image
        Return Me.imgImageImageOriginal
    End Function

    Public Function GetZoomedImage() As System.Drawing.Image
        Return Me.imgImageZoomed
    End Function

    Public Sub SetZoomedImage(ByVal imgZoomed As System.Drawing.Image)
        Me.imgImageZoomed = imgZoomed
        Me.iZoomedWidth = imgZoomed.Width
        Me.iZoomedHeight = imgZoomed.Height
    End Sub

    ''' <summary>
    ''' SetImageZoom replaces imgImageZoomed through its ByRef parameter, so the sizes read
    ''' afterwards are those of the new bitmap. If the bitmap cannot be allocated, the previous
    ''' zoomed image and its sizes remain, but the new factor is still recorded.
    ''' </summary>
    Public Sub ZoomImage(ByVal iZoomFactor As Integer)
        SetImageZoom(Me.imgImageZoomed, Me.imgImageImageOriginal, iZoomFactor)
        Me.iZoomedWidth = Me.imgImageZoomed.Width
        Me.iZoomedHeight = Me.imgImageZoomed.Height
        Me.iCurrentZoomFactor = iZoomFactor
    End Sub

    Public Sub ConvertXYToZoomed(ByVal xLoc As Integer, _
                                 ByVal yLoc As Integer, _
                                 ByRef xZoomed As Integer, _
                                 ByRef yZoomed As Integer)
        ' VB's / is floating-point division, so nothing is truncated before CInt rounds. With an
        ' original width of 200 and a zoomed width of 240, x = 50 maps to 50 / 200 * 240 = 60.
        If Me.iCurrentZoomFactor <> 0 Then
            xZoomed = CInt((xLoc / Me.iWidth) * iZoomedWidth)
            yZoomed = CInt((yLoc / Me.iHeight) * iZoomedHeight)
        Else
            xZoomed = xLoc
            yZoomed = yLoc
        End If
    End Sub

    Public Sub ConvertZoomedToXY(ByVal xZoomed As Integer, _
                                 ByVal yZoomed As Integer, _
                                 ByRef xLoc As Integer, _
                                 ByRef yLoc As Integer)
        ' Inverse of ConvertXYToZoomed: with the same sizes, a zoomed x of 60 returns 60 / 240 *
        ' 200 = 50.
        If Me.iCurrentZoomFactor <> 0 Then
            xLoc = CInt((xZoomed / Me.iZoomedWidth) * iWidth)
            yLoc = CInt((yZoomed / Me.iZoomedHeight) * iHeight)
        Else
            xLoc = xZoomed
            yLoc = yZoomed
        End If
    End Sub

    Public Sub ConvertPointToZoomed(ByVal p As PointF, _
                                     ByRef pZoomed As PointF)
        If Me.iCurrentZoomFactor <> 0 Then
            pZoomed.X = (p.X / Me.iWidth) * Me.iZoomedWidth
            pZoomed.Y = (p.Y / Me.iHeight) * Me.iZoomedHeight
        Else
            pZoomed.X = p.X
            pZoomed.Y = p.Y
        End If
    End Sub

    Public Function ConvertPointToZoomed(ByVal p As PointF) As PointF
        Dim pZoomed As New PointF
        If Me.iCurrentZoomFactor <> 0 Then
            pZoomed.X = (p.X / Me.iWidth) * Me.iZoomedWidth
            pZoomed.Y = (p.Y / Me.iHeight) * Me.iZoomedHeight
        Else
            pZoomed.X = p.X
            pZoomed.Y = p.Y
        End If
        Return pZoomed
    End Function

    ''' <summary>
    ''' Multiplies before dividing, unlike ConvertZoomedToXY; the result matches up to
    ''' floating-point rounding.
    ''' </summary>
    Public Sub ConvertZoomedToPoint(ByVal pZoomed As PointF, _
                                     ByRef p As PointF)
        If Me.iCurrentZoomFactor <> 0 Then
            p.X = (pZoomed.X * Me.iWidth) / Me.iZoomedWidth
            p.Y = (pZoomed.Y * Me.iHeight) / Me.iZoomedHeight
        Else
            p.X = pZoomed.X
            p.Y = pZoomed.Y
        End If
    End Sub

    Public Function ConvertZoomedToPoint(ByVal pZoomed As PointF) As PointF
        Dim p As New PointF
        If Me.iCurrentZoomFactor <> 0 Then
            p.X = (pZoomed.X * Me.iWidth) / Me.iZoomedWidth
            p.Y = (pZoomed.Y * Me.iHeight) / Me.iZoomedHeight
        Else
            p.X = pZoomed.X
            p.Y = pZoomed.Y
        End If
        Return p
    End Function

    ''' <summary>
    ''' Width and height go through the same point conversion as the corner, which is valid because
    ''' the mapping is a pure scale with no offset. With both axes scaled by 1.2, the rectangle
    ''' 10,20,40,30 becomes 12,24,48,36. Each value is rounded separately, so the far edge can
    ''' differ by one pixel.
    ''' </summary>
    Public Function ConvertRectToZoomed(ByVal r As Rectangle) As Rectangle
        Dim tl As PointF
        Me.ConvertPointToZoomed(New PointF(r.X, r.Y), tl)
        Dim sz As PointF
        Me.ConvertPointToZoomed(New PointF(r.Width, r.Height), sz)
        Return New Rectangle(New Point(CInt(tl.X), CInt(tl.Y)), New Size(CInt(sz.X), CInt(sz.Y)))
    End Function


    Public Function ConvertZoomedToRect(ByVal rZoomed As Rectangle) As Rectangle
        Dim tl As PointF
        Me.ConvertZoomedToPoint(New PointF(rZoomed.X, rZoomed.Y), tl)
        Dim sz As PointF
        Me.ConvertZoomedToPoint(New PointF(rZoomed.Width, rZoomed.Height), sz)
        Return New Rectangle(New Point(CInt(tl.X), CInt(tl.Y)), New Size(CInt(sz.X), CInt(sz.Y)))
    End Function

    ''' <summary>
    ''' Draws srcImage into a new premultiplied 32-bit ARGB bitmap whose size is the source size
    ''' times zoomLevel / 100, so zoomLevel 150 on a 400 by 300 source gives 600 by 450. A zoomLevel
    ''' of 0 leaves imageToSet as it was, and a failed allocation returns silently. Other failures
    ''' are shown in a message box rather than thrown.
    ''' </summary>
    Public Sub SetImageZoom(ByRef imageToSet As System.Drawing.Image, _
                             ByVal srcImage As System.Drawing.Image, _
                             ByVal zoomLevel As Integer)
        Try
            'convert zoomLevel to a double over 1, i.e. 20% = 1.2, 5% =1.05
            Dim dblZoomLevel As Double = zoomLevel / 100
            If Not zoomLevel = 0 Then

                ' create a new bitmap object
                Dim bmpZoomed As System.Drawing.Bitmap = Nothing
                Try
                    bmpZoomed = New System.Drawing.Bitmap(CInt(dblZoomLevel * srcImage.Width), CInt(dblZoomLevel * srcImage.Height), Imaging.PixelFormat.Format32bppPArgb)
                Catch ex As Exception
                    Exit Sub
                End Try
                imageToSet = Nothing
                imageToSet = bmpZoomed
                'get a new Graphics from the bitmap object
                Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmpZoomed)
                g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

                ' The destination rectangle spans the whole new bitmap and the source rectangle
                ' spans the whole source image, so DrawImage stretches one onto the other in pixel
                ' units.
                Dim r As New Rectangle(0, 0, bmpZoomed.Width, bmpZoomed.Height)
                'draw the existing photo image with the new scale
                g.DrawImage(srcImage, r, 0, 0, srcImage.Width, srcImage.Height, _
                    System.Drawing.GraphicsUnit.Pixel)
                ' Only the Graphics is released here; the bitmap stays alive as imageToSet.
                g.Dispose()
            End If
        Catch ex As Exception
            MsgBox("setimagezoom: " & ex.Message)
        End Try
    End Sub
End Class

''' <summary>
''' These globals are shared by all the report forms. g_xpr is set either by Main or by
''' ShowXPressReports when another application hosts the wizard, and each form field holds the
''' single instance reused by its ShowForm helper.
''' </summary>
Public Module modXPressReports
    Public g_xpr As IXPressReports = Nothing
    Public g_frmReportWiz As frmReportWizard = Nothing
    Public g_frmCustomReports As frmReportsAddEdit = Nothing
    Public g_frmFilters As frmFilters = Nothing
    Public g_frmReportFiles As frmReportFiles = Nothing
    Public g_frmScheduleReports As frmScheduledReports = Nothing
    Public g_frmReportSections As frmReportSections = Nothing

    ''' <summary>
    ''' Returns the data connection string and type, each on its own line after a leading line
    ''' break; the application database settings are not included.
    ''' </summary>
    Public Function SettingsToString() As String
        Dim sSettings As String = ""

        sSettings = vbCrLf & "Connection String:" & My.Settings.ConnectionString & vbCrLf & _
        "Connection Type:" & My.Settings.ConnectionType & vbCrLf

        Return sSettings
    End Function

    ''' <summary>
    ''' Standalone entry point. It loops until a connection works, prompting for settings whenever a
    ''' check fails; cancelling the settings dialog ends the application before any form runs.
    ''' </summary>
    <STAThread()> _
    Public Sub Main()

        'http://stackoverflow.com/questions/2850788/my-settings-settings-save-not-saving-user-config-when-application-updated-with
        Dim sErr As String = ""

        'Handle when the application is upgraded
        If My.Settings.SettingsUpdated = False Then
            ' Upgrade pulls user settings forward from a previous application version, and saving
            ' the flag as True keeps it from running again on later starts.
            My.Settings.Upgrade()
            My.Settings.SettingsUpdated = True
            My.Settings.Save()
        End If

        Dim bNeedToPromptForConnection As Boolean = False
        Dim bConnectionSuccessful As Boolean = False

        'If the ConnectionString variables are not set then prompt for connection
        If String.IsNullOrEmpty(My.Settings.ConnectionString) _
            OrElse String.IsNullOrEmpty(My.Settings.AppDBConnectionString) _
            OrElse String.IsNullOrEmpty(My.Settings.ReportsSQLLocation) _
            OrElse String.IsNullOrEmpty(My.Settings.ReportsSQLFileLocation) Then
            ' Any of the four settings being empty forces the prompt on the first pass, in remote
            ' mode as well as local.
            bNeedToPromptForConnection = True
        End If

        If Not My.Settings.RemoteApplication Then
            ' Local mode tests the reporting database and then the application database with one
            ' cDb, switching its connection string in between. The second test runs only if the
            ' first passed.
            Dim db As New cDb(My.Settings.ConnectionString, My.Settings.ConnectionType)
            bConnectionSuccessful = db.TestConnection(sErr)

            If Not bConnectionSuccessful Then
                bNeedToPromptForConnection = True
            End If

            If Not bNeedToPromptForConnection Then
                db.SetConnString(My.Settings.AppDBConnectionString, My.Settings.AppDBConnectionType)
                bConnectionSuccessful = db.TestConnection(sErr)

                If Not bConnectionSuccessful Then
                    bNeedToPromptForConnection = True
                End If
            End If
        End If

        ' Each pass may prompt, then builds a fresh g_xpr and wizard form. The loop exits only
        ' once bConnectionSuccessful is True, and any failure sets the prompt flag for the next
        ' pass.
        While True
            If bNeedToPromptForConnection Then
                ' The My.Settings properties are passed ByRef, so VB copies the dialog's edited
                ' values back into the settings when the call returns, and Save then persists
                ' them.
                Dim result As DialogResult = ShowXPressReportsSettings(My.Settings.RemoteApplication, My.Settings.ServiceHostName, My.Settings.ServicePort, My.Settings.AuthenticationPort, My.Settings.ServiceUsername, My.Settings.ServicePassword, _
                                                                       My.Settings.ServiceValidateCert, My.Settings.ServiceCertificateIdentity, _
                                                                       My.Settings.ConnectionString, My.Settings.ConnectionType, My.Settings.AppDBConnectionString, My.Settings.AppDBConnectionType, _
                                                                       My.Settings.ReportsSQLLocation, My.Settings.ReportsSQLFileLocation, sErr)
                If result = DialogResult.OK Then
                    My.Settings.Save()
                Else
                    MsgBox("Error Setting up XPressReports Connections. Closing " & vbCrLf & sErr)
                    Return
                End If
            End If

            If My.Settings.RemoteApplication Then
                ' Remote mode connects to the service with the stored host, ports and credentials,
                ' and routes the client's log messages through WriteLogText.
                g_xpr = New XPressReports(My.Settings.ServiceHostName, My.Settings.ServicePort, My.Settings.AuthenticationPort, My.Settings.ServiceUsername, _
                                                  My.Settings.ServicePassword, "XPressReports.exe", _
                                                  My.Settings.ServiceValidateCert, My.Settings.ServiceCertificateIdentity, AddressOf WriteLogText, False)
            Else
                g_xpr = New XPressReports()
            End If

            ' An earlier pass may have left a wizard form behind, so it is disposed before being
            ' replaced.
            If g_frmReportWiz IsNot Nothing Then g_frmReportWiz.Dispose()
            g_frmReportWiz = New frmReportWizard()

            If My.Settings.RemoteApplication = False Then
                Dim create_new_db As Boolean = False
                ' The SQL script paths default to files beside the executable unless the settings
                ' name other files.
                Dim sReportsSQL As String = GetApplicationExecutablePath() & "DefaultXPressReports.sql"
                If Not String.IsNullOrEmpty(My.Settings.ReportsSQLLocation) Then
                    sReportsSQL = My.Settings.ReportsSQLLocation
                End If

                Dim sReportsFileSQL As String = GetApplicationExecutablePath() & "DefaultXPressReportsReportFiles.sql"
                If Not String.IsNullOrEmpty(My.Settings.ReportsSQLFileLocation) Then
                    sReportsFileSQL = My.Settings.ReportsSQLFileLocation
                End If

                ' create_new_db is passed as False, and the result of initialization decides
                ' whether the loop ends.
                bConnectionSuccessful = g_xpr.InitializeXPressReports(My.Settings.ConnectionString, My.Settings.ConnectionType, _
                                                                      My.Settings.AppDBConnectionString, My.Settings.AppDBConnectionType, _
                                                                      True, create_new_db, sReportsSQL, sReportsFileSQL, My.Settings.SelectedAppCulture, sErr)
            Else
                Dim sConnString As String = ""
                Dim sAppConnString As String = ""
                ' Any exception from the service calls leaves the strings empty. That is treated
                ' the same as the service returning nothing, and it leads to the settings prompt.
                Try
                    sConnString = g_xpr.ConnectionString()
                    sAppConnString = g_xpr.ReturnConnectionStringFromAppDB()
                Catch ex As Exception

                End Try



                ' Remote success is judged by the service returning both strings, not by a
                ' database test on this machine.
                If String.IsNullOrEmpty(sConnString) OrElse String.IsNullOrEmpty(sAppConnString) Then
                    Dim result As DialogResult = ShowXPressReportsSettings(My.Settings.RemoteApplication, My.Settings.ServiceHostName, My.Settings.ServicePort, My.Settings.AuthenticationPort, _
                        My.Settings.ServiceUsername, My.Settings.ServicePassword, My.Settings.ServiceValidateCert, My.Settings.ServiceCertificateIdentity, _
                        My.Settings.ConnectionString, My.Settings.ConnectionType, My.Settings.AppDBConnectionString, My.Settings.AppDBConnectionType, My.Settings.ReportsSQLLocation, My.Settings.ReportsSQLFileLocation, sErr)
                    If result = DialogResult.OK Then
                        My.Settings.Save()
                        ' The next pass connects again with the new settings.
                        bNeedToPromptForConnection = False
                        ' Continue skips the success check and starts a pass that builds a new
                        ' service client without prompting.
                        Continue While
                    Else
                        MsgBox("Error Setting up XPressReports Connections. Closing " & vbCrLf & sErr)
                        Return
                    End If
                End If
                ' Both connection strings came from the service.
                bConnectionSuccessful = True
            End If

            If bConnectionSuccessful Then
                Exit While
            Else
                bNeedToPromptForConnection = True
            End If
        End While

        ' Runs the message loop with the wizard as the main form; Main returns when that form
        ' closes.
        Application.Run(g_frmReportWiz)
    End Sub

    ''' <summary>
    ''' Adapter matching the logging callback handed to the remote XPressReports client. LOG_ERROR
    ''' becomes an Error entry and every other type becomes an Information entry; the source
    ''' argument is ignored.
    ''' </summary>
    Public Sub WriteLogText(ByVal sMessage As String, _
                                             ByVal iType As Logging.LOG_TYPE, _
                                             ByVal iSRC As Logging.LOG_SOURCE)
        If iType = LOG_TYPE.LOG_ERROR Then
            WriteLog(sMessage, EventLogEntryType.Error)
        Else
            WriteLog(sMessage)
        End If
    End Sub

    ''' <summary>
    ''' Echoes to the console only when running interactively, showing errors in yellow and
    ''' restoring the previous colour. It then writes to the "XPressReports Log" event log under the
    ''' XPressReports source. sMessage must not be Nothing, since its Length is read.
    ''' </summary>
    Public Sub WriteLog(ByVal sMessage As String, _
                        Optional ByVal eType As EventLogEntryType = EventLogEntryType.Information)

        If Environment.UserInteractive Then
            Dim originalColor = Console.ForegroundColor
            If eType = EventLogEntryType.Error Then
                Console.ForegroundColor = ConsoleColor.Yellow
            End If
            Console.WriteLine(eType.ToString & " : XPressReports " & sMessage)
            Console.ForegroundColor = originalColor
        End If

        'Write to actual log
        Using log As New EventLog("XPressReports Log")
            log.Source = "XPressReports"

            ' The message is cut to 31000 characters to stay below the event log's per-entry size
            ' limit, past which WriteEntry throws.
            If sMessage.Length >= 31000 Then
                sMessage = sMessage.Substring(0, 31000)
            End If
            log.WriteEntry(sMessage, eType)
        End Using
    End Sub


    ''' <summary>
    ''' Entry point for a host application that already has an IXPressReports. It adopts that
    ''' instance as g_xpr, reuses or creates the wizard, passes the report ID filter, and shows the
    ''' wizard modelessly, so the call returns at once. Returns False with the exception text in
    ''' sErr if showing fails.
    ''' </summary>
    Public Function ShowXPressReports(ByVal xpr As IXPressReports, ByVal sFilteredReportIDs As String, ByVal sCurrentCultureInfo As String, ByRef sErr As String) As Boolean
        g_xpr = xpr
        'http://stackoverflow.com/questions/2850788/my-settings-settings-save-not-saving-user-config-when-application-updated-with
        'Handle when the application is upgraded
        If My.Settings.SettingsUpdated = False Then
            My.Settings.Upgrade()
            My.Settings.SettingsUpdated = True
            My.Settings.Save()
        End If

        Dim bRet As Boolean = True
        Try
            If g_frmReportWiz Is Nothing Then
                g_frmReportWiz = New frmReportWizard
            End If
            g_frmReportWiz.sFilteredReportIDs = sFilteredReportIDs

            g_frmReportWiz.Show()
            g_frmReportWiz.BringToFront()
        Catch ex As Exception
            bRet = False
            sErr = ex.Message
        End Try

        Return bRet
    End Function

    ''' <summary>
    ''' Rebuilds the list with the eight fixed ranges in order, then selects the entry whose ID
    ''' equals range. A negative range, or one matching no entry, leaves nothing selected because
    ''' Clear also resets the selection.
    ''' </summary>
    Public Sub FillDateSelector(ByRef cbo As ComboBox, ByVal range As DATE_RANGES)
        cbo.Items.Clear()
        cbo.Items.Add(New ItemWithID("Today", DATE_RANGES.TODAY))
        cbo.Items.Add(New ItemWithID("Yesterday", DATE_RANGES.YESTERDAY))
        cbo.Items.Add(New ItemWithID("Current Week", DATE_RANGES.WEEK))
        cbo.Items.Add(New ItemWithID("Last Week", DATE_RANGES.LASTWEEK))
        cbo.Items.Add(New ItemWithID("Current Month", DATE_RANGES.MONTH))
        cbo.Items.Add(New ItemWithID("Last Month", DATE_RANGES.LASTMONTH))
        cbo.Items.Add(New ItemWithID("Current Year", DATE_RANGES.YEAR))
        cbo.Items.Add(New ItemWithID("Custom Range", DATE_RANGES.CUSTOM))

        If range >= 0 Then
            For Each item As ItemWithID In cbo.Items
                If item.ID = CInt(range) Then
                    cbo.SelectedItem = item
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates a frmSettings, lets it edit the ByRef values in place, and disposes it before
    ''' returning the dialog result. Callers treat OK as the signal to save.
    ''' </summary>
    Public Function ShowXPressReportsSettings(ByRef bRemoteConnection As Boolean, _
                                            ByRef sRemoteHostname As String, _
                                            ByRef iServicePort As Integer, _
                                            ByRef iAuthPort As Integer, _
                                            ByRef sRemoteUsername As String, _
                                            ByRef sRemotePassword As String, _
                                            ByRef bValidateRemoteCert As String, _
                                            ByRef sRemoteCertName As String, _
                                            ByRef sDBConnString As String, _
                                            ByRef sDBConnType As String, _
                                            ByRef sAppConnString As String, _
                                            ByRef sAppConnType As String, _
                                            ByRef sReportsSQL As String, _
                                            ByRef sReportsFileSQL As String, _
                                            ByRef sErr As String) As DialogResult
        Dim settingsFrom As New frmSettings(sErr)
        Dim result As DialogResult = settingsFrom.ShowXPressReportsSettings(bRemoteConnection, sRemoteHostname, iServicePort, iAuthPort, sRemoteUsername, sRemotePassword, bValidateRemoteCert, sRemoteCertName, sDBConnString, sDBConnType, sAppConnString, sAppConnType, sReportsSQL, sReportsFileSQL, sErr)
        settingsFrom.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Each ShowForm helper keeps one instance in its global field: the first call creates and
    ''' shows it, and later calls reshow and raise the same instance. Here iID reaches the form only
    ''' when it is first created; later calls ignore it.
    ''' </summary>
    Public Sub ShowFormCustomReports(ByVal iID As Integer)
        If g_frmCustomReports Is Nothing Then
            g_frmCustomReports = New frmReportsAddEdit(iID)

            g_frmCustomReports.Show()
        Else
            g_frmCustomReports.Show()
            g_frmCustomReports.BringToFront()
        End If
    End Sub

    Public Sub ShowFormReportFilters()
        If g_frmFilters Is Nothing Then
            g_frmFilters = New frmFilters

            g_frmFilters.Show()
        Else
            g_frmFilters.Show()
            g_frmFilters.BringToFront()
        End If
    End Sub

    Public Sub ShowFormReportFiles()
        If g_frmReportFiles Is Nothing Then
            g_frmReportFiles = New frmReportFiles

            g_frmReportFiles.Show()
        Else
            g_frmReportFiles.Show()
            g_frmReportFiles.BringToFront()
        End If
    End Sub

    Public Sub ShowFormReportSections()
        If g_frmReportSections Is Nothing Then
            g_frmReportSections = New frmReportSections

            g_frmReportSections.Show()
        Else
            g_frmReportSections.Show()
            g_frmReportSections.BringToFront()
        End If
    End Sub

    Public Sub ShowFormScheduleReports(ByVal sr As ScheduledReport)
        If g_frmScheduleReports Is Nothing Then
            g_frmScheduleReports = New frmScheduledReports


            g_frmScheduleReports.Show()
        Else
            g_frmScheduleReports.Show()
            g_frmScheduleReports.BringToFront()
        End If
        ' Unlike the other helpers, this one loads the scheduled report on every call, whether the
        ' form was just created or already open.
        g_frmScheduleReports.LoadNewScheduledReport(sr)
    End Sub
End Module
