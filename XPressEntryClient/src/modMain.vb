' Starts the client and holds the globals its windows and service connection share. Main runs the
' login window's message loop and then closes the service channel. UpdateServiceStatus can be
' called from any thread and moves itself onto the main window's thread before touching the status
' label. PrintLocalReport turns a table into tab-joined text lines and pages them through a print
' preview.
Imports Ralvaria.Utilities.Logging
Imports XPressEntry
Imports XPressEntryAPIServiceInterface
Imports XPressEntryForms

''' <summary>The client's start and the globals of its windows and service connection.</summary>
Public Module modMain
    ''' <summary>
    ''' Shared across the client; each stays Nothing until some code assigns it.
    ''' </summary>
    Public g_frmLogin As frmLogin = Nothing
    Public g_frmMDIHost As frmMDIHost = Nothing
    Public g_frmServiceSetup As frmServiceSetup = Nothing
    Public g_cXPEAPIService As cXPressEntryAPIServiceInterface = Nothing

    ''' <summary>
    ''' Application.Run returns only when the login window closes, so every later window has to live
    ''' inside that loop.
    ''' </summary>
    Public Sub Main()
        Application.EnableVisualStyles()
        g_frmLogin = New frmLogin
        Application.Run(g_frmLogin)
        ' Skipped when no connection was ever made.
        If g_cXPEAPIService IsNot Nothing Then g_cXPEAPIService.CloseChannel()
    End Sub

    ''' <summary>Shows the service connection state in the main window's status strip (called from the service client's threads).</summary>
    Public Sub UpdateServiceStatus(bConnected As Boolean, iStatus As modXPEDataTypes.CONNECTION_STATUS, sErr As String)
        ' Read into a local once, so a later reassignment of the global cannot change the form
        ' between the checks and the call.
        Dim frm = g_frmMDIHost
        ' A closed window, or one without a handle yet, cannot be invoked, so the update is
        ' dropped.
        If frm Is Nothing OrElse frm.IsDisposed OrElse Not frm.IsHandleCreated Then Exit Sub
        If frm.InvokeRequired Then
            ' Queues the same call on the window's thread and returns without waiting, so the
            ' service thread is never blocked by the interface.
            frm.BeginInvoke(Sub() UpdateServiceStatus(bConnected, iStatus, sErr))
        Else
            ' Only the first line of a multi-line error is shown, so the strip stays one line
            ' high.
            frm.lblServiceStatus.Text = If(bConnected, "Service: connected", "Service: " & iStatus.ToString() & " " & sErr.Split(ControlChars.Cr, ControlChars.Lf)(0))
        End If
    End Sub

    ''' <summary>Prints a page's table (Occupancy's Print): one line a row, through the print preview.</summary>
    Public Sub PrintLocalReport(sTitle As String, dt As DataTable)
        ' The first line is the title and the second is the column names, so a table with 3 rows
        ' prints 5 lines.
        Dim lines As New List(Of String) From {sTitle, String.Join(vbTab, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))}
        For Each dr As DataRow In dt.Rows
            lines.Add(String.Join(vbTab, dr.ItemArray))
        Next
        ' Lives outside the handler, so each PrintPage call continues from the line where the
        ' previous page stopped.
        Dim iLine = 0
        Using doc As New Printing.PrintDocument With {.DocumentName = sTitle}
            AddHandler doc.PrintPage, Sub(s, e)
                                          Dim y = e.MarginBounds.Top
                                          While iLine < lines.Count AndAlso y < e.MarginBounds.Bottom
                                              e.Graphics.DrawString(lines(iLine), SystemFonts.DefaultFont, Brushes.Black, e.MarginBounds.Left, y)
                                              y += SystemFonts.DefaultFont.Height
                                              iLine += 1
                                          End While
                                          ' Asks for another page only while lines remain.
                                          e.HasMorePages = iLine < lines.Count
                                      End Sub
            Using dlg As New PrintPreviewDialog With {.Document = doc}
                dlg.ShowDialog(g_frmMDIHost)
            End Using
        End Using
    End Sub
End Module
