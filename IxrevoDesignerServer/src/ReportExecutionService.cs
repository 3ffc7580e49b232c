/*
 * Runs a report once into PDF, plain text, CSV or a saved metafile, and maps engine failures to
 * two exception types callers can catch. Every run keeps the same order: client parameter values
 * first, then connection binding, which adds the host's fixed values. Then comes synchronous
 * execution, and last, disconnecting every connection whether or not the run succeeded. Text, CSV
 * and metafile share Run, while PDF repeats the same steps inline because it reads the writer's
 * stream. CSV and metafile output come from the metafile that a PDF print run records.
 */
using System.Globalization;
using System.Text;
using System.Text.Json;
using Microsoft.Extensions.Logging;
using Ixrevo.Drawing;
using Ixrevo.Drawing.CrossPlatform;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

/// <summary>
/// An engine error during a report run, carrying the name of the report
/// object and the property involved, when known.
/// </summary>
public sealed class ReportExecutionException : Exception
{
    /// <summary>
    /// Null when the engine error names no report object or property. Both values are taken from
    /// ReportException or ReportNamedException in Run and ExecuteToPdf.
    /// </summary>
    public string? ComponentName { get; }
    public string? PropertyName { get; }

    public ReportExecutionException(string message, string? componentName, string? propertyName, Exception inner)
        : base(message, inner) => (ComponentName, PropertyName) = (componentName, propertyName);
}

/// <summary>A report that has no data to print.</summary>
public sealed class ReportNoDataException : Exception
{
    public ReportNoDataException(string message, Exception inner) : base(message, inner)
    {
    }
}

/// <summary>
/// Runs reports on the server: parameters bound, output in the requested format.
/// </summary>
public sealed class ReportExecutionService
{
    private readonly ReportDocumentService _documents;
    private readonly ILogger<ReportExecutionService> _logger;

    /// <summary>
    /// Keys match case-insensitively, so PDF and pdf find the same entry. Execute returns the media
    /// type and extension together with the bytes.
    /// </summary>
    public static readonly IReadOnlyDictionary<string, (string MediaType, string Extension)> Formats =
        new Dictionary<string, (string, string)>(StringComparer.OrdinalIgnoreCase)
        {
            ["pdf"] = ("application/pdf", "pdf"),
            ["metafile"] = ("application/x-ixrevo-metafile", "rpmf"),
            ["text"] = ("text/plain; charset=utf-8", "txt"),
            ["csv"] = ("text/csv; charset=utf-8", "csv"),
        };

    public ReportExecutionService(ReportDocumentService documents, ILogger<ReportExecutionService> logger)
    {
        _documents = documents;
        _logger = logger;
    }

    /// <summary>Runs the report in the named format (pdf when none is given).
    /// Unknown names throw.</summary>
    public (byte[] Bytes, string MediaType, string Extension) Execute(
        Report report,
        IReadOnlyDictionary<string, JsonElement>? parameters,
        string format)
    {
        // Blank or null input falls back to pdf, and other input is trimmed. For example, " CSV "
        // finds the csv entry, is lowered for the switch, and runs ExecuteToCsv.
        format = string.IsNullOrWhiteSpace(format) ? "pdf" : format.Trim();
        if (!Formats.TryGetValue(format, out var formatDetails))
        {
            throw new ArgumentException($"Unknown format '{format}'. Use pdf, metafile, text or csv.");
        }
        var bytes = format.ToLowerInvariant() switch
        {
            "pdf" => ExecuteToPdf(report, parameters),
            "metafile" => ExecuteToMetafile(report, parameters),
            "text" => ExecuteToText(report, parameters),
            "csv" => ExecuteToCsv(report, parameters),
            _ => throw new ArgumentException("Unknown format"),
        };
        return (bytes, formatDetails.MediaType, formatDetails.Extension);
    }

    /// <summary>
    /// The report's pages as plain text, UTF-8.
    /// </summary>
    public byte[] ExecuteToText(Report report, IReadOnlyDictionary<string, JsonElement>? parameters)
        => Run(report, parameters, () =>
        {
            // Uses the PLAIN driver. A null PrintResult yields an empty byte array rather than
            // failing.
            var replay = new PrintOutText { ForceDriverName = "PLAIN", EmptyReportThrowException = true };
            replay.Print(report.MetaFile);
            return Encoding.UTF8.GetBytes(replay.PrintResult ?? "");
        });

    /// <summary>
    /// The report's pages as delimited text, UTF-8 with its preamble; the
    /// pages are recorded by a PDF print run first.
    /// </summary>
    public byte[] ExecuteToCsv(Report report, IReadOnlyDictionary<string, JsonElement>? parameters)
        => Run(report, parameters, () =>
        {
            // This PDF run writes no file. It only records the pages into report.MetaFile, which
            // the CSV export then reads with a semicolon as separator and a double quote as quote
            // character.
            var measure = new PrintOutPDFFreeType { FileName = "", Compressed = report.PDFCompressed, PDFConformance = report.PDFConformance, EmptyReportThrowException = true };
            measure.Print(report.MetaFile);
            var csv = PrintOutCSV.ExportToCSV(report.MetaFile, true, 1, 1, ";", '"');
            return Encoding.UTF8.GetPreamble().Concat(Encoding.UTF8.GetBytes(csv)).ToArray();
        });

    /// <summary>
    /// This is the shared sequence for text, CSV and metafile: produce only renders, and everything
    /// around it is set up and torn down here.
    /// </summary>
    private byte[] Run(Report report, IReadOnlyDictionary<string, JsonElement>? parameters, Func<byte[]> produce)
    {
        ApplyParameters(report, parameters);
        // Binding runs after client values, so host fixed values overwrite them. It runs outside
        // the try, so a binding error propagates as thrown and the finally does not release
        // connections.
        _documents.BindConnections(report);
        // A server run has no UI to keep responsive.
        report.AsyncExecution = false;

        try
        {
            return produce();
        }
        catch (NoDataToPrintException ex)
        {
            // Engine errors are rewrapped with the original kept as the inner exception; any other
            // exception passes through unchanged.
            throw new ReportNoDataException(ex.Message, ex);
        }
        catch (ReportException ex)
        {
            // ReportException names its object through Item, which may be null, whereas
            // ReportNamedException carries the name directly.
            throw new ReportExecutionException(ex.Message, ex.Item?.Name, ex.PropertyName, ex);
        }
        catch (ReportNamedException ex)
        {
            throw new ReportExecutionException(ex.Message, ex.ItemName, ex.PropertyName, ex);
        }
        finally
        {
            // Release whatever connections the run left open.
            ReportConnections.DisconnectAll(report);
        }
    }

    /// <summary>
    /// Prints the report through the PDF writer and returns the bytes of its
    /// PDF stream.
    /// </summary>
    public byte[] ExecuteToPdf(Report report, IReadOnlyDictionary<string, JsonElement>? parameters)
    {
        // Keeps the same order as Run: client values, binding, a synchronous run, and
        // disconnection in the finally.
        ApplyParameters(report, parameters);
        _documents.BindConnections(report);
        report.AsyncExecution = false;

        try
        {
            // An empty FileName means no file: the bytes are taken from PDFStream below.
            var printOut = new PrintOutPDFFreeType { FileName = "", Compressed = report.PDFCompressed, PDFConformance = report.PDFConformance, EmptyReportThrowException = true };
            printOut.Print(report.MetaFile);

            // ToArray copies a MemoryStream whole, whatever its Position.
            if (printOut.PDFStream is MemoryStream memory)
            {
                return memory.ToArray();
            }

            // Any other stream is copied from its start.
            using var copy = new MemoryStream();
            // Other streams are rewound first, so they must support seeking.
            printOut.PDFStream.Position = 0;
            printOut.PDFStream.CopyTo(copy);
            return copy.ToArray();
        }
        catch (Ixrevo.Drawing.NoDataToPrintException ex)
        {
            throw new ReportNoDataException(ex.Message, ex);
        }
        catch (ReportException ex)
        {
            throw new ReportExecutionException(ex.Message, ex.Item?.Name, ex.PropertyName, ex);
        }
        catch (ReportNamedException ex)
        {
            throw new ReportExecutionException(ex.Message, ex.ItemName, ex.PropertyName, ex);
        }
        finally
        {
            ReportConnections.DisconnectAll(report);
        }
    }

    /// <summary>
    /// The report's metafile, recorded by a PDF print run and saved as is,
    /// nothing rendered.
    /// </summary>
    public byte[] ExecuteToMetafile(Report report, IReadOnlyDictionary<string, JsonElement>? parameters)
        => Run(report, parameters, () =>
        {
            var printOut = new PrintOutPDFFreeType { FileName = "", Compressed = report.PDFCompressed, PDFConformance = report.PDFConformance, EmptyReportThrowException = true };
            printOut.Print(report.MetaFile);
            // The PDF run only records the pages; the saved bytes are the metafile, not the PDF.
            var metafile = report.MetaFile;

            using var stream = new MemoryStream();
            metafile.SaveToStream(stream, true);
            return stream.ToArray();
        });

    private static void ApplyParameters(Report report, IReadOnlyDictionary<string, JsonElement>? parameters)
    {
        // Null or empty input leaves every parameter's current value untouched.
        if (parameters is null || parameters.Count == 0)
        {
            return;
        }
        foreach (var param in report.Params.Cast<Param>())
        {
            // Alias is tried before Name. Matching follows the caller's dictionary comparer, so
            // case sensitivity depends on the caller. Parameters with no entry keep their value.
            if (parameters.TryGetValue(param.Alias, out var value)
                || parameters.TryGetValue(param.Name, out value))
            {
                param.Value = Variant.VariantFromObject(ToClr(value));
            }
        }
    }

    private static object? ToClr(JsonElement value)
    {
        switch (value.ValueKind)
        {
            case JsonValueKind.Null or JsonValueKind.Undefined:
                return null;
            case JsonValueKind.True:
                return true;
            case JsonValueKind.False:
                return false;
            case JsonValueKind.Number:
                // Whole numbers become long and others become double. For example, 3 gives 3L,
                // while 2.5 fails TryGetInt64 and gives 2.5.
                return value.TryGetInt64(out var i) ? i : value.GetDouble();
            // A string in 'yyyy-...' form that parses as a date becomes a DateTime.
            case JsonValueKind.String:
                // The string must parse first and also be at least 10 characters long with a
                // hyphen at index 4. A shorter string that parses as a date still stays a string.
                return DateTime.TryParse(value.GetString(), null, DateTimeStyles.RoundtripKind, out var date)
                    && value.GetString()!.Length >= 10 && value.GetString()![4] == '-'
                    ? (object)date
                    : value.GetString();
            default:
                // Objects and arrays are passed on as their raw JSON text.
                return value.GetRawText();
        }
    }
}
