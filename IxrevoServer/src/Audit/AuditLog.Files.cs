/*
 * The audit log: one JSON entry per line in DataPath/logs/audit-yyyyMMdd.jsonl, a file per UTC
 * day. Read returns a day's entries newest first, those that contain the filter text in any field.
 */
using System.Globalization;
using System.Text;
using System.Text.Json;
using Ixrevo.Server.Configuration;

namespace Ixrevo.Server.Audit;

/// <summary>
/// Write and Read share _gate, so within this instance a read never sees a half-appended line.
/// </summary>
public sealed class AuditLog(ServerPaths paths)
{
    private readonly object _gate = new();
    private string Folder => Path.Combine(paths.DataPath, "logs");

    public void Write(AuditEntry entry)
    {
        // Serialized outside the lock; the trailing newline keeps each entry on one line.
        var line = JsonSerializer.Serialize(entry) + "\n";
        lock (_gate)
        {
            Directory.CreateDirectory(Folder);
            // The file follows the entry's own TimeUtc, so an entry goes to the day of its
            // timestamp, not the day of the write. The folder is created on first use.
            File.AppendAllText(Path.Combine(Folder, $"audit-{entry.TimeUtc:yyyyMMdd}.jsonl"), line);
        }
    }

    /// The days that have a log, newest first, as yyyyMMdd.
    public IReadOnlyList<string> Days()
        => !Directory.Exists(Folder) ? [] : Directory.EnumerateFiles(Folder, "audit-*.jsonl")
            .Select(f => Path.GetFileNameWithoutExtension(f)["audit-".Length..])
            .Where(d => DateTime.TryParseExact(d, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out _))
            .OrderByDescending(d => d, StringComparer.Ordinal).ToList();

    public IReadOnlyList<AuditEntry> Read(string day, string? filter, int max)
    {
        var file = Path.Combine(Folder, $"audit-{day}.jsonl");
        // A day containing a character not allowed in file names, or with no file, gives an empty
        // list.
        if (day.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || !File.Exists(file)) return [];
        string[] lines;
        lock (_gate) lines = File.ReadAllLines(file);
        // Lines are appended in order, so reversing puts the newest first. Blank lines are
        // skipped, and the trimmed filter matches any formatted field ignoring case, so "404" also
        // finds that status. max is applied after filtering.
        return lines.Reverse().Where(l => l.Length > 0)
            .Select(l => JsonSerializer.Deserialize<AuditEntry>(l)!)
            .Where(e => string.IsNullOrWhiteSpace(filter) || Fields(e).Any(f => f.Contains(filter.Trim(), StringComparison.OrdinalIgnoreCase)))
            .Take(max).ToList();
    }

    public string ToCsv(IEnumerable<AuditEntry> entries)
    {
        var csv = new StringBuilder("TimeUtc;User;Auth;Ip;ForwardedFor;Alias;Report;Format;Parameters;Status;Bytes;Ms;Error\r\n");
        // Fields holding ; " or a line break are quoted with inner quotes doubled: a;b becomes
        // "a;b", and say "hi" becomes "say ""hi""". Each row ends in CRLF.
        foreach (var e in entries)
            csv.AppendJoin(';', Fields(e).Select(f => f.IndexOfAny([';', '"', '\r', '\n']) >= 0 ? "\"" + f.Replace("\"", "\"\"") + "\"" : f)).Append("\r\n");
        return csv.ToString();
    }

    /// <summary>
    /// Thirteen fields in the CSV header's order. The time has second precision, and numbers use
    /// invariant culture.
    /// </summary>
    private static string[] Fields(AuditEntry e) =>
    [
        e.TimeUtc.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), e.User, e.Auth, e.Ip, e.ForwardedFor, e.Alias,
        e.Report, e.Format, e.Parameters, e.Status.ToString(CultureInfo.InvariantCulture),
        e.Bytes.ToString(CultureInfo.InvariantCulture), e.Ms.ToString(CultureInfo.InvariantCulture), e.Error,
    ];
}
