/*
 * Describes the record AuditLog writes for each request; every text field defaults to an empty
 * string rather than null, so fields a writer leaves unset stay empty.
 */
using Ixrevo.Server.Configuration;

namespace Ixrevo.Server.Audit;

/// One audited request. Bytes counts response bytes, Ms the handling time, Error a
/// failure line (empty when the request succeeded).
public sealed class AuditEntry
{
    /// <summary>
    /// AiBridgeAudit fills this from DateTime.UtcNow.
    /// </summary>
    public DateTime TimeUtc { get; set; }
    public string User { get; set; } = "";
    public string Auth { get; set; } = "";
    public string Ip { get; set; } = "";
    public string ForwardedFor { get; set; } = "";
    public string Alias { get; set; } = "";
    public string Report { get; set; } = "";
    public string Format { get; set; } = "";
    public string Parameters { get; set; } = "";
    public int Status { get; set; }
    public long Bytes { get; set; }
    public long Ms { get; set; }
    public string Error { get; set; } = "";
    /// The rendering exception, full stack trace included.
    public string Stack { get; set; } = "";
}
