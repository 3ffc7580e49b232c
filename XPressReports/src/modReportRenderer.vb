' Each builder takes a DataTable and returns a whole file as bytes, writing nothing to disk.
' BuildCSV quotes each field through CsvField. BuildPDF lays rows out with two local lambdas that
' share the current page, graphics and y position, and it installs ReportFontResolver process-wide
' before making any font. The resolver reads one font file on first use and serves it for every
' face.
Imports System.IO
Imports System.Text
Imports ClosedXML.Excel
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

''' <summary>
''' Writes a report's rows as CSV, as a PDF table (PDFsharp) or as an Excel sheet (ClosedXML).
''' </summary>
Public Module modReportRenderer
    Public Function BuildCSV(ByVal dt As DataTable) As Byte()
        Dim sb As New StringBuilder
        ' The header line comes from the column names. AppendLine ends each line with
        ' Environment.NewLine, which is CRLF on Windows and LF elsewhere.
        sb.AppendLine(String.Join(",", dt.Columns.Cast(Of DataColumn).Select(Function(c) CsvField(c.ColumnName))))
        For Each dr As DataRow In dt.Rows
            ' DBNull becomes an empty field. CStr formats other values with the current culture,
            ' so 1.5 may come out as "1,5", which CsvField then quotes.
            sb.AppendLine(String.Join(",", dr.ItemArray.Select(Function(o) CsvField(If(IsDBNull(o), "", CStr(o))))))
        Next
        ' GetBytes emits no byte-order mark.
        Return Encoding.UTF8.GetBytes(sb.ToString)
    End Function

    Private Function CsvField(ByVal s As String) As String
        ' Quotes a field only when it holds a comma, quote, CR or LF, doubling inner quotes. For
        ' example, say "hi" becomes "say ""hi""", and a,b becomes "a,b". Any other text is left
        ' exactly as is.
        If s.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then Return """" & s.Replace("""", """""") & """"
        Return s
    End Function

    Public Function BuildExcel(ByVal dt As DataTable, ByVal sTitle As String) As Byte()
        Using wb As New XLWorkbook(), ms As New MemoryStream
            ' ClosedXML writes the DataTable as a table on the sheet, with the column names as its
            ' header row.
            wb.Worksheets.Add(dt, "Report")
            wb.Properties.Title = sTitle
            wb.SaveAs(ms)
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>
    ''' A title, the date range, then the rows as a table in equal columns; cells are cut to fit
    ''' and pages are added as the rows need.
    ''' </summary>
    Public Function BuildPDF(ByVal dt As DataTable, ByVal sTitle As String, ByVal rv As XPRReportValues) As Byte()
        ' The font resolver is global to the process. It is set only when none exists, so a
        ' resolver installed elsewhere is kept.
        If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New ReportFontResolver
        Dim doc As New PdfDocument
        doc.Info.Title = sTitle
        ' The family name is irrelevant, since ReportFontResolver maps every family to the same
        ' face.
        Dim fTitle As New XFont("Sans", 14), fHead As New XFont("Sans", 9, XFontStyleEx.Bold), fRow As New XFont("Sans", 9)
        Const MARGIN As Double = 40, LINE As Double = 14
        Dim page As PdfPage = Nothing, g As XGraphics = Nothing, y As Double = 0
        Dim iCols As Integer = Math.Max(dt.Columns.Count, 1)
        ' Disposes the previous page's graphics before opening the next page, then restarts y at
        ' the top margin.
        Dim NewPage = Sub()
                          If g IsNot Nothing Then g.Dispose()
                          page = doc.AddPage()
                          g = XGraphics.FromPdfPage(page)
                          y = MARGIN
                      End Sub
        Dim DrawRow = Sub(cells As String(), f As XFont)
                          ' Checks before drawing. For example, on an 842-point-high page a row at
                          ' y 790 moves to a new page, because 790 + 14 > 842 - 40.
                          If y + LINE > page.Height.Point - MARGIN Then NewPage()
                          ' Columns split the width between the margins equally. For example, a
                          ' 595-point page with 5 columns gives (595 - 80) / 5 = 103 points each.
                          Dim w As Double = (page.Width.Point - 2 * MARGIN) / iCols
                          ' The date line is a single cell, so it is also cut to one column's
                          ' width.
                          For i As Integer = 0 To cells.Length - 1
                              Dim s As String = cells(i)
                              ' Drops one character at a time until the text fits within 4 points
                              ' less than the column width. At least one character is always kept,
                              ' even if it overflows.
                              While s.Length > 1 AndAlso g.MeasureString(s, f).Width > w - 4
                                  s = s.Substring(0, s.Length - 1)
                              End While
                              g.DrawString(s, f, XBrushes.Black, MARGIN + i * w, y, XStringFormats.TopLeft)
                          Next
                          y += LINE
                      End Sub
        NewPage()
        g.DrawString(sTitle, fTitle, XBrushes.Black, MARGIN, y, XStringFormats.TopLeft)
        y += LINE * 1.5
        ' The end date is shown one day earlier, as if it were exclusive: an end_date on the first
        ' of a month prints as the last day of the month before.
        If rv IsNot Nothing Then DrawRow({rv.start_date.ToShortDateString & " - " & rv.end_date.AddDays(-1).ToShortDateString}, fRow)
        y += LINE / 2
        DrawRow(dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray, fHead)
        For Each dr As DataRow In dt.Rows
            DrawRow(dr.ItemArray.Select(Function(o) If(IsDBNull(o), "", CStr(o))).ToArray, fRow)
        Next
        ' The last page's graphics are closed here, because NewPage only closes earlier ones.
        g.Dispose()
        Using ms As New MemoryStream
            doc.Save(ms)
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>
    ''' PDFsharp finds no fonts by itself outside Windows: every face is one sans-serif TrueType
    ''' file of the system's fonts folder.
    ''' </summary>
    Private Class ReportFontResolver
        Implements IFontResolver

        ''' <summary>
        ''' Shared, so the file is read once per process and reused by every face.
        ''' </summary>
        Private Shared m_bFont As Byte() = Nothing

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            ' Every family maps to the one face. The bold and italic flags are passed as
            ' simulation requests, so those styles are synthesised from the regular file.
            Return New FontResolverInfo("Sans", bold, italic)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            If m_bFont Is Nothing Then
                Dim liFiles As New List(Of String)
                ' On systems without a fonts special folder, GetFolderPath returns an empty
                ' string, which the check skips. All subfolders are searched, but only .ttf files
                ' are found.
                For Each sDir As String In {Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "/usr/share/fonts"}
                    If sDir <> "" AndAlso Directory.Exists(sDir) Then liFiles.AddRange(Directory.GetFiles(sDir, "*.ttf", SearchOption.AllDirectories))
                Next
                ' Takes the first file in search order whose name is any of the three, not the
                ' first name in this list.
                Dim sFile As String = liFiles.FirstOrDefault(Function(f) {"DejaVuSans.ttf", "arial.ttf", "LiberationSans-Regular.ttf"}.Contains(Path.GetFileName(f), StringComparer.OrdinalIgnoreCase))
                ' With no .ttf file at all, First throws and m_bFont stays Nothing, so the next
                ' call searches again.
                If sFile Is Nothing Then sFile = liFiles.First()
                m_bFont = File.ReadAllBytes(sFile)
            End If
            Return m_bFont
        End Function
    End Class
End Module
