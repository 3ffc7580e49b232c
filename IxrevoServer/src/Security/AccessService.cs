/*
 * Decides how people enter the server and guards the first setup with a one-time installation
 * code. A mode forced by the container options wins over the mode saved in the store. Setup is
 * required while there is no mode, or while the mode is "users" and there are no users yet.
 * Initialize runs at startup: it may create an administrator from the options, then logs a new
 * code if setup is still required. CompleteSetup checks that code, saves the chosen mode and may
 * create the first administrator; the code and the failure counter are shared state held under
 * _gate.
 */
using System.Security.Cryptography;
using Microsoft.Extensions.Options;
using Ixrevo.Server.Options;

namespace Ixrevo.Server.Security;

/// <summary>
/// How people get in (the access mode) and the installation code.
/// First start, nothing configured: a short code appears in the log and
/// the setup asks for it plus the access mode the people pick.
/// A mode forced by the container settings wins when it is set.
/// </summary>
public sealed class AccessService
{
    /// <summary>
    /// The alphabet has 32 characters and no I, O, 0 or 1, so each of the 8 code characters carries
    /// 5 bits, 40 bits in all.
    /// </summary>
    private const string CodeAlphabet = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789";
    /// <summary>
    /// Once this many wrong codes have been entered, NewCode replaces the code and resets the
    /// count.
    /// </summary>
    private const int MaxCodeAttempts = 10;

    private readonly AccessStore _store;
    private readonly ServerOptions _options;
    private readonly ILogger<AccessService> _logger;
    /// <summary>
    /// Null until NewCode runs, and null again after a setup completes.
    /// </summary>
    private string? _setupCode;
    private int _failedAttempts;
    private readonly object _gate = new();

    public AccessService(AccessStore store, IOptions<ServerOptions> options,
                         ILogger<AccessService> logger)
    {
        _store = store;
        _options = options.Value;
        _logger = logger;
    }

    /// <summary>Mode forced by the container ("users" or "trusted"), null if none.</summary>
    public string? EnvironmentMode
    {
        get
        {
            // Trimmed and lowercased, so " Users " counts as "users". Any other value falls
            // through to the TrustedNetwork flag.
            var a = _options.Auth?.Trim().ToLowerInvariant();
            if (a == "users" || a == "trusted")
                return a;
            if (_options.TrustedNetwork) return "trusted";
            return null;
        }
    }

    public string? Mode => EnvironmentMode ?? _store.StoredMode;
    public bool IsTrusted => Mode == "trusted";
    /// <summary>
    /// For example, mode "users" with an empty user list still counts as not set up.
    /// </summary>
    public bool SetupRequired =>
        Mode == null ||
        (Mode == "users" && !_store.HasUsers);

    /// <summary>Startup: shortcut admin and first-start code.</summary>
    public void Initialize()
    {
        // The administrator is created only when a password is configured. The name defaults to
        // ADMIN when AdminUser is blank.
        if (Mode == "users" && !_store.HasUsers &&
            !string.IsNullOrEmpty(_options.AdminPassword))
        {
            try
            {
                var created = _store.CreateUser(
                    string.IsNullOrWhiteSpace(_options.AdminUser) ? "ADMIN" : _options.AdminUser,
                    null, _options.AdminPassword, admin: true, groups: null,
                    createdBy: "environment", logAccess: true);
                _logger.LogInformation("Administrator {User} created from the container settings", created.Name);
            }
            catch (ArgumentException ex)
            {
                _logger.LogError("The administrator of the container settings could not be created: {Message}", ex.Message);
            }
        }

        // SetupRequired is read after the administrator attempt, so a successful creation means no
        // code is logged.
        if (SetupRequired) NewCode();
    }

    /// <summary>Completes the first setup. Throws with the reason when not valid.</summary>
    public AccessUser? CompleteSetup(string? code, string? mode, string? adminUser, string? adminPassword)
    {
        lock (_gate)
        {
            if (!SetupRequired)
                throw new InvalidOperationException("The server is already set up.");
            // If no code exists yet, one is made and logged. A caller can only match it by reading
            // the log.
            if (_setupCode == null) NewCode();
            if (!SameCode(code, _setupCode!))
            {
                _failedAttempts++;
                _logger.LogWarning("Wrong installation code ({Attempts}/{Max})", _failedAttempts, MaxCodeAttempts);
                // NewCode also sets _failedAttempts back to zero.
                if (_failedAttempts >= MaxCodeAttempts) NewCode();
                throw new UnauthorizedAccessException("The installation code is not right. It is in the server's log (docker logs).");
            }

            // A forced mode overrides what the caller asks for.
            var chosen = EnvironmentMode ?? mode?.Trim().ToLowerInvariant();
            if (chosen != "users" && chosen != "trusted")
                throw new ArgumentException("Choose how people enter: own users or trusted network.");

            AccessUser? admin = null;
            // In trusted mode, or when users already exist, null is returned.
            if (chosen == "users" && !_store.HasUsers)
            {
                admin = _store.CreateUser(
                    string.IsNullOrWhiteSpace(adminUser) ? "ADMIN" : adminUser,
                    null, adminPassword ?? "", admin: true, groups: null,
                    createdBy: "installation", logAccess: true);
            }
            if (EnvironmentMode == null)
                _store.SetMode(chosen);

            // Clearing the code means it cannot be used again.
            _setupCode = null;
            _failedAttempts = 0;
            _logger.LogInformation("Installation completed: access mode {Mode}", chosen);
            return admin;
        }
    }

    private void NewCode()
    {
        // The lock can be entered again by the same thread, so calling this from CompleteSetup
        // while it holds _gate does not block.
        lock (_gate)
        {
            var chars = new char[8];
            for (int i = 0; i < chars.Length; i++)
                chars[i] = CodeAlphabet[RandomNumberGenerator.GetInt32(CodeAlphabet.Length)];
            // For example, "ABCD2345" becomes "ABCD-2345".
            _setupCode = new string(chars, 0, 4) + "-" + new string(chars, 4, 4);
            _failedAttempts = 0;
            _logger.LogWarning(
                "\n==============================================================\n" +
                "  Ixrevo Server is not set up yet.\n" +
                "  Open this server in a browser and enter the installation code:\n\n" +
                "      {Code}\n\n" +
                "  (it changes on every start and after {Max} wrong attempts)\n" +
                "==============================================================",
                _setupCode, MaxCodeAttempts);
        }
    }

    private static bool SameCode(string? given, string expected)
    {
        // Both sides are normalized, so "abcd 2345" matches "ABCD-2345".
        var a = System.Text.Encoding.ASCII.GetBytes(Normalize(given));
        var b = System.Text.Encoding.ASCII.GetBytes(Normalize(expected));
        // FixedTimeEquals takes the same time whichever bytes differ.
        return a.Length == b.Length && CryptographicOperations.FixedTimeEquals(a, b);
    }

    /// <summary>
    /// Keeps only letters and digits, uppercased. Null gives an empty string.
    /// </summary>
    internal static string Normalize(string? s)
        => new((s ?? "").Where(char.IsLetterOrDigit).Select(char.ToUpperInvariant).ToArray());
}
