/*
 * Settings object whose property initializers give the defaults used when a value is not set: a
 * relative "data" folder, the ADMIN account name, a seven-day session, 60 seconds to the AI API's
 * first headers and 360 seconds of idle wait, and ten versions kept per report. Auth and
 * AdminPassword start null and every switch starts false, so report connections and accepting any
 * certificate are off until turned on.
 */
namespace Ixrevo.Server.Options;

/// <summary>Server-level configuration (not report DB connection options).</summary>
public sealed class ServerOptions
{
    /// <summary>
    /// Name of the configuration section these settings belong to.
    /// </summary>
    public const string SectionName = "Server";

    /// <summary>Where reports, history and AI settings are stored.</summary>
    public string DataPath { get; set; } = "data";

    /// <summary>How the server identifies its callers.</summary>
    public string? Auth { get; set; }

    /// <summary>Treat the callers' network as trusted.</summary>
    public bool TrustedNetwork { get; set; }

    /// <summary>Name of the initial administrator account.</summary>
    public string AdminUser { get; set; } = "ADMIN";

    /// <summary>Initial ADMIN password.</summary>
    public string? AdminPassword { get; set; }

    /// <summary>Session lifetime (rolling): a week.</summary>
    public int SessionDays { get; set; } = 7;

    /// <summary>Allow a report to connect to its database at all.</summary>
    public bool AllowReportConnections { get; set; }

    /// <summary>LLM service used by the assistant.</summary>
    public string ApiUrl { get; set; } = "https://aiapi.example";

    /// <summary>TLS connections to external database servers: accept any
    /// server certificate.</summary>
    public bool AcceptAnyCertificate { get; set; }

    /// <summary>Seconds to get the first headers back from the API.</summary>
    public int AiHeadersTimeoutSeconds { get; set; } = 60;

    /// <summary>Seconds of silence from the API before giving up.</summary>
    public int AiIdleTimeoutSeconds { get; set; } = 360;

    /// <summary>Version files kept per report.</summary>
    public int VersionsToKeep { get; set; } = 10;
}
