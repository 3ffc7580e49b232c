/*
 * Stand-in for the report engine's renderer (Ixrevo.Drawing: MetaFile, the PDF, text and CSV
 * printouts, NoDataToPrintException, IDbCommandExecuter), with the members the designer server
 * calls. A print run executes the report's datasets, records their rows as lines on A4 pages in
 * the MetaFile, and writes them as a plain PDF (Courier, one text line per row), as padded text or
 * as CSV.
 */
using System.Data;
using System.Globalization;
using System.IO.Compression;
using System.Text;
using Ixrevo.Reporting;
using Newtonsoft.Json;

namespace Ixrevo.Drawing
{
    public class NoDataToPrintException : Exception
    {
        public NoDataToPrintException(string message) : base(message) { }
    }

    /// Runs the commands of a connection the host provides.
    public interface IDbCommandExecuter
    {
        IDbCommand CreateCommand();
        DataTable Open(IDbCommand command);
    }

    public class MetaPages
    {
        public List<List<string>> Items { get; } = new();
        public int CurrentCount => Items.Count;
    }

    /// The pages a print run records: each page holds text lines, each line its cells.
    public class MetaFile
    {
        public const int LinesPerPage = 70;
        internal const int CharsPerLine = 95;
        private readonly Report _report;
        internal List<List<string[]>> Lines { get; } = new();

        public MetaFile(Report report) => _report = report;

        /// Page size in twips (A4 by default) and its index in the predefined sizes.
        public int CustomX { get; set; } = 11906;
        public int CustomY { get; set; } = 16838;
        public int PageSizeIndex { get; set; }
        public MetaPages Pages { get; } = new();

        /// Runs the report and records its pages: per dataset a title, the column names and the rows.
        internal void Record(bool emptyThrows)
        {
            Lines.Clear();
            var page = new List<string[]>();
            int rows = 0;
            foreach (var (title, table) in _report.Run())
            {
                if (page.Count > 0) page.Add(new[] { "" });
                page.Add(new[] { title });
                page.Add(table.Columns.Cast<DataColumn>().Select(c => c.ColumnName).ToArray());
                foreach (DataRow row in table.Rows)
                {
                    if (page.Count >= LinesPerPage) { Lines.Add(page); page = new List<string[]>(); }
                    page.Add(row.ItemArray.Select(v => Convert.ToString(v is DBNull ? "" : v is byte[] b ? $"({b.Length} bytes)" : v, CultureInfo.InvariantCulture)).ToArray());
                    rows++;
                }
            }
            if (rows == 0 && emptyThrows)
                throw new NoDataToPrintException("No data to print");
            Lines.Add(page);
            Pages.Items.Clear();
            Pages.Items.AddRange(Lines.Select(TextLines));
        }

        /// A page as text: the cells of each line padded to the widest cell of their column.
        private static List<string> TextLines(List<string[]> page)
        {
            var widths = new Dictionary<int, int>();
            foreach (var cells in page.Where(l => l.Length > 1))
                for (int i = 0; i < cells.Length; i++)
                    widths[i] = Math.Max(widths.GetValueOrDefault(i), Math.Min(cells[i].Length, 30));
            return page.Select(cells => cells.Length == 1 ? cells[0]
                : string.Join("  ", cells.Select((c, i) => (c.Length > 30 ? c[..30] : c).PadRight(widths[i]))).TrimEnd()).ToList();
        }

        public void SaveToStream(Stream stream, bool compressed)
        {
            var json = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new { CustomX, CustomY, PageSizeIndex, Pages = Lines }));
            if (!compressed) { stream.Write(json); return; }
            using var zip = new GZipStream(stream, CompressionLevel.Optimal, leaveOpen: true);
            zip.Write(json);
        }
    }

    public class PrintOutText
    {
        public string ForceDriverName { get; set; }
        public bool EmptyReportThrowException { get; set; }
        public string PrintResult { get; private set; }

        public void Print(MetaFile meta)
        {
            meta.Record(EmptyReportThrowException);
            PrintResult = string.Join("\f\n", meta.Pages.Items.Select(p => string.Join("\n", p) + "\n"));
        }
    }

    public static class PrintOutCSV
    {
        /// The recorded lines of the pages (all, or fromPage..toPage counted from 1) as delimited text.
        public static string ExportToCSV(MetaFile meta, bool allPages, int fromPage, int toPage, string separator, char quote)
        {
            var csv = new StringBuilder();
            var pages = allPages ? meta.Lines : meta.Lines.Skip(fromPage - 1).Take(toPage - fromPage + 1);
            foreach (var cells in pages.SelectMany(p => p))
                csv.Append(string.Join(separator, cells.Select(c => c.Contains(separator) || c.Contains(quote) || c.Contains('\n')
                    ? quote + c.Replace(quote.ToString(), new string(quote, 2)) + quote : c))).Append("\r\n");
            return csv.ToString();
        }
    }
}

namespace Ixrevo.Drawing.CrossPlatform
{
    /// Writes the recorded pages as a PDF with the standard Courier font, into PDFStream and,
    /// when FileName is set, into that file.
    public class PrintOutPDFFreeType
    {
        public string FileName { get; set; }
        public bool Compressed { get; set; }
        public int PDFConformance { get; set; }
        public bool EmptyReportThrowException { get; set; }
        public Stream PDFStream { get; private set; } = new MemoryStream();

        public void Print(MetaFile meta)
        {
            meta.Record(EmptyReportThrowException);
            var latin1 = Encoding.Latin1;
            var pdf = new MemoryStream();
            var offsets = new List<long>();
            void Obj(string body, byte[] stream = null)
            {
                offsets.Add(pdf.Position);
                pdf.Write(latin1.GetBytes($"{offsets.Count} 0 obj\n{body}\n"));
                if (stream != null)
                {
                    pdf.Write(latin1.GetBytes("stream\n"));
                    pdf.Write(stream);
                    pdf.Write(latin1.GetBytes("\nendstream\n"));
                }
                pdf.Write(latin1.GetBytes("endobj\n"));
            }
            pdf.Write(latin1.GetBytes("%PDF-1.4\n%\xE2\xE3\xCF\xD3\n"));
            int pages = meta.Pages.CurrentCount;
            double width = meta.CustomX / 20.0, height = meta.CustomY / 20.0;
            Obj("<< /Type /Catalog /Pages 2 0 R >>");
            Obj($"<< /Type /Pages /Count {pages} /Kids [{string.Join(" ", Enumerable.Range(0, pages).Select(i => $"{4 + 2 * i} 0 R"))}] >>");
            Obj("<< /Type /Font /Subtype /Type1 /BaseFont /Courier /Encoding /WinAnsiEncoding >>");
            foreach (var lines in meta.Pages.Items)
            {
                var text = new StringBuilder("BT /F1 9 Tf 11 TL ").Append(FormattableString.Invariant($"36 {height - 48} Td "));
                foreach (var line in lines)
                    text.Append('(').Append(Escape(line.Length > MetaFile.CharsPerLine ? line[..MetaFile.CharsPerLine] : line)).Append(")' ");
                byte[] content = latin1.GetBytes(text.Append("ET").ToString());
                string filter = "";
                if (Compressed)
                {
                    var packed = new MemoryStream();
                    using (var zlib = new ZLibStream(packed, CompressionLevel.Optimal)) zlib.Write(content);
                    content = packed.ToArray();
                    filter = " /Filter /FlateDecode";
                }
                Obj(FormattableString.Invariant($"<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {width} {height}] /Resources << /Font << /F1 3 0 R >> >> /Contents {offsets.Count + 2} 0 R >>"));
                Obj($"<< /Length {content.Length}{filter} >>", content);
            }
            long xref = pdf.Position;
            var tail = new StringBuilder($"xref\n0 {offsets.Count + 1}\n0000000000 65535 f \n");
            foreach (var offset in offsets) tail.Append(offset.ToString("D10")).Append(" 00000 n \n");
            tail.Append($"trailer\n<< /Size {offsets.Count + 1} /Root 1 0 R >>\nstartxref\n{xref}\n%%EOF\n");
            pdf.Write(latin1.GetBytes(tail.ToString()));
            pdf.Position = 0;
            PDFStream = pdf;
            if (!string.IsNullOrEmpty(FileName))
                File.WriteAllBytes(FileName, pdf.ToArray());
        }

        private static string Escape(string line)
            => new(line.Select(c => c > 255 ? '?' : c).ToArray().SelectMany(c => c is '(' or ')' or '\\' ? new[] { '\\', c } : new[] { c }).ToArray());
    }
}
