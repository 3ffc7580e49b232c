/*
 * Describes, builds and splits ADO.NET connection strings for any provider registered with
 * DbProviderFactories, by reflecting over that provider's connection string builder. Describe
 * lists the builder's writable typed properties with a form type, a default and any enum values,
 * and puts the provider's main parameters first in MainParameters order. Build sets form values on
 * a fresh builder, as typed properties or raw keys, and Parse reverses it, keeping only values
 * that differ from a blank builder. All three use IsClrProperty to pick the same properties, so a
 * name Describe offers is the name Build accepts and Parse returns.
 */
using System.ComponentModel;
using System.Data.Common;
using System.Globalization;
using System.Reflection;

namespace Ixrevo.Server.Connections;

/// <summary>
/// Describes the connection parameters of each ADO.NET provider for the user interfaces.
/// The properties come from the driver's own connection string builder.
/// </summary>
public static class ConnectionParameters
{
    /// <summary>The main parameters of the providers the server knows about, in display order</summary>
    private static readonly Dictionary<string, string[]> MainParameters = new(StringComparer.OrdinalIgnoreCase)
    {
        ["FirebirdSql.Data.FirebirdClient"] = new[] { "DataSource", "Port", "Database", "UserID", "Password", "Charset", "ServerType" },
        ["PostgreSQL"] = new[] { "Host", "Port", "Database", "Username", "Password", "SslMode" },
        ["MySQLConnector"] = new[] { "Server", "Port", "Database", "UserID", "Password", "SslMode" },
        ["SQLServer"] = new[] { "DataSource", "InitialCatalog", "UserID", "Password", "IntegratedSecurity", "Encrypt", "TrustServerCertificate" },
        ["SQLiteCore"] = new[] { "DataSource", "Mode", "Password", "Cache" },
        ["System.Data.Odbc"] = new[] { "Dsn", "Driver", "Uid", "Pwd", "Server", "Database" }
    };

    /// <summary>Friendly names of the providers</summary>
    public static readonly Dictionary<string, string> Labels = new(StringComparer.OrdinalIgnoreCase)
    {
        ["FirebirdSql.Data.FirebirdClient"] = "Firebird",
        ["PostgreSQL"] = "PostgreSQL",
        ["MySQLConnector"] = "MySQL / MariaDB",
        ["SQLServer"] = "SQL Server",
        ["SQLiteCore"] = "SQLite",
        ["System.Data.Odbc"] = "ODBC"
    };

    /// <summary>
    /// The provider name must already be registered with DbProviderFactories or GetFactory throws;
    /// a registered provider missing from MainParameters gets no main parameters and a purely
    /// alphabetical list.
    /// </summary>
    public static List<ConnectionParameterInfo> Describe(string providerFactory)
    {
        var factory = DbProviderFactories.GetFactory(providerFactory);
        var sample = factory.CreateConnectionStringBuilder()
            ?? throw new InvalidOperationException($"Provider {providerFactory} has no connection string builder");
        var claimed = MainParameters.TryGetValue(providerFactory, out var main)
            ? main
            : Array.Empty<string>();

        var all = new List<ConnectionParameterInfo>();
        foreach (PropertyDescriptor prop in TypeDescriptor.GetProperties(sample))
        {
            // Skips descriptors that are not writable typed properties of the builder, such as
            // Keys or ConnectionString, so only real settings reach the form.
            if (!IsClrProperty(sample, prop)) continue;

            var info = new ConnectionParameterInfo
            {
                Name = prop.Name,
                IsPassword = IsPasswordName(prop.Name),
                Description = string.IsNullOrWhiteSpace(prop.Description) ? null : prop.Description
            };

            // A nullable property such as int? is classified by its underlying type, so it is
            // still offered as an int.
            var type = Nullable.GetUnderlyingType(prop.PropertyType) ?? prop.PropertyType;
            object? value = null;
            // A getter that throws on a blank builder leaves that parameter without a default
            // instead of failing the whole description.
            try { value = prop.GetValue(sample); } catch { }

            if (type == typeof(bool))
            {
                info.Type = "bool";
                info.DefaultValue = value is bool b ? (b ? "true" : "false") : null;
            }
            else if (type.IsEnum)
            {
                info.Type = "enum";
                info.EnumValues = new Dictionary<string, int>();
                // Each member name is mapped to its numeric value, so a form can show names while
                // knowing the numbers behind them.
                foreach (var name in Enum.GetNames(type))
                {
                    info.EnumValues.TryAdd(name, Convert.ToInt32(Enum.Parse(type, name), CultureInfo.InvariantCulture));
                }
                // The default is given by member name; when the value matches no single member,
                // for example a combined flags value, ToString's text is used instead.
                info.DefaultValue = value is not null ? Enum.GetName(type, value) ?? value.ToString() : null;
            }
            else if (type == typeof(int) || type == typeof(long) || type == typeof(short)
                || type == typeof(uint) || type == typeof(ushort) || type == typeof(byte))
            {
                // All integer widths share one form type, and defaults are written with the
                // invariant culture so they read the same on any server culture.
                info.Type = "int";
                info.DefaultValue = value is null ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
            }
            else
            {
                // Every other type, including string and floating point, is offered as text; an
                // empty default is reported as null so the form shows no value rather than an
                // empty one.
                info.Type = "string";
                var text = value is null ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
                info.DefaultValue = string.IsNullOrEmpty(text) ? null : text;
            }

            all.Add(info);
        }

        // The ODBC driver hides its useful keys from its builder
        if (string.Equals(providerFactory, "System.Data.Odbc", StringComparison.OrdinalIgnoreCase))
        {
            foreach (var key in OdbcFreeKeys)
            {
                // A key is added only when the builder did not already report a property of that
                // name, compared ignoring case, so no key appears twice.
                if (!all.Any(r => r.Name.Equals(key, StringComparison.OrdinalIgnoreCase)))
                {
                    all.Add(new ConnectionParameterInfo { Name = key, Type = "string", IsPassword = IsPasswordName(key) });
                }
            }
        }

        // Maps each main name to its position, e.g. for PostgreSQL Host→0, Port→1, Database→2,
        // which the ordering below uses.
        var order = claimed.Select((name, i) => (name, i)).ToDictionary(x => x.name, x => x.i, StringComparer.OrdinalIgnoreCase);
        foreach (var item in all) item.IsMain = order.ContainsKey(item.Name);
        // Main parameters come first in MainParameters order, then the rest alphabetically; for
        // PostgreSQL that gives Host, Port, Database, Username, Password, SslMode, as far as the
        // builder has those properties, followed by the others by name.
        return all.OrderBy(r => r.IsMain ? 0 : 1)
            .ThenBy(r => order.TryGetValue(r.Name, out var i) ? i : int.MaxValue)
            .ThenBy(r => r.Name, StringComparer.OrdinalIgnoreCase)
            .ToList();
    }

    /// <summary>
    /// Turns a provider's parameters into a standard connection string. The builder escapes every
    /// value, so a password with a ';' cannot break the string
    /// </summary>
    public static string Build(string providerFactory, IReadOnlyDictionary<string, string?> values)
    {
        // A fresh builder is used on every call, so nothing from an earlier call carries over into
        // the result.
        var factory = DbProviderFactories.GetFactory(providerFactory);
        var builder = factory.CreateConnectionStringBuilder()
            ?? throw new InvalidOperationException($"Provider {providerFactory} has no connection string builder");
        var props = TypeDescriptor.GetProperties(builder);

        foreach (var (name, raw) in values)
        {
            // Null, empty or blank values are skipped, so a field left empty in a form keeps the
            // driver's default instead of being set to an empty value.
            var text = raw?.Trim() ?? "";
            if (text.Length == 0) continue;

            // Find with ignoreCase true lets a key match its typed property whatever its casing,
            // so 'port' sets Port.
            var prop = props.Find(name, true);
            if (prop != null && IsClrProperty(builder, prop))
            {
                var type = Nullable.GetUnderlyingType(prop.PropertyType) ?? prop.PropertyType;
                object value;
                if (type.IsEnum)
                {
                    // Enum text matches a member name ignoring case, or a number, since
                    // Enum.TryParse also accepts numeric text; on failure the message lists every
                    // allowed member.
                    if (!Enum.TryParse(type, text, ignoreCase: true, out var enumValue))
                        throw new ArgumentException($"{name}: '{text}' is not one of {string.Join(", ", Enum.GetNames(type))}");
                    value = enumValue!;
                }
                else if (type == typeof(bool))
                    value = ParseBool(text, name);
                else if (type == typeof(string))
                    value = text;
                else
                {
                    // Other types go through the property's TypeConverter with the invariant
                    // culture, so '5432' becomes 5432 for an int; any converter or ChangeType
                    // failure is rethrown as ArgumentException carrying the parameter name.
                    try { value = prop.Converter.ConvertFromInvariantString(text) ?? Convert.ChangeType(text, type, CultureInfo.InvariantCulture); }
                    catch (Exception e) { throw new ArgumentException($"{name}: {e.Message}"); }
                }
                // Setting through the typed property lets the builder choose the keyword and the
                // quoting it writes for this value.
                prop.SetValue(builder, value);
            }
            else
            {
                // Keys without a typed property are kept as typed
                builder[name] = text;
            }
        }

        return builder.ConnectionString;
    }

    /// <summary>
    /// Breaks a connection string back into its parameters. Values that differ from a blank
    /// builder are named after the driver's typed properties where it has them
    /// </summary>
    public static Dictionary<string, string> Parse(string providerFactory, string connectionString)
    {
        var parameters = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        // A null or blank string returns an empty dictionary before the provider is looked up.
        if (string.IsNullOrWhiteSpace(connectionString)) return parameters;

        var factory = DbProviderFactories.GetFactory(providerFactory);
        var builder = factory.CreateConnectionStringBuilder()
            ?? throw new InvalidOperationException($"Provider {providerFactory} has no connection string builder");
        // An untouched second builder supplies the defaults each value is compared against, so
        // only settings that differ from the driver's defaults are reported.
        var blank = factory.CreateConnectionStringBuilder();
        // Assigning ConnectionString makes the builder parse the text; malformed text throws from
        // here to the caller.
        builder.ConnectionString = connectionString;
        var props = TypeDescriptor.GetProperties(builder);

        // Strongly typed properties carry their canonical name
        foreach (PropertyDescriptor prop in props)
        {
            if (!IsClrProperty(builder, prop)) continue;
            object? value, blankValue;
            try { value = prop.GetValue(builder); blankValue = prop.GetValue(blank); }
            catch { continue; }
            // A value equal to the driver default is dropped even when the string states it, e.g.
            // Port=5432 disappears when 5432 is the default, while Port=6543 is kept as 'Port'.
            if (Equals(value, blankValue)) continue;
            // Enums are written by member name so that Build can parse them back; other values use
            // the invariant culture.
            var text = value is Enum ? value.ToString() : Convert.ToString(value, CultureInfo.InvariantCulture);
            if (!string.IsNullOrEmpty(text)) parameters[prop.Name] = text;
        }

        // Keys the driver kept as they were written. Each one is tried on a fresh
        // builder: if it sets a typed property there, the typed name is used
        foreach (string key in builder.Keys)
        {
            if (!builder.TryGetValue(key, out var raw) || raw == null) continue;
            var text = Convert.ToString(raw, CultureInfo.InvariantCulture) ?? "";
            if (text.Length == 0) continue;
            if (blank != null && blank.TryGetValue(key, out var blankRaw) && Equals(raw, blankRaw)) continue;
            var typed = props.Find(key, true);
            // A key that names a typed property was already reported by the first loop, so it is
            // skipped here.
            if (typed != null && IsClrProperty(builder, typed)) continue;
            string? alias = null;
            try
            {
                // The raw key is set alone on a fresh builder; the first typed property that then
                // differs from the blank builder supplies the name, so a synonym keyword is
                // reported under the property it sets.
                var check = factory.CreateConnectionStringBuilder();
                check[key] = raw;
                foreach (PropertyDescriptor prop in TypeDescriptor.GetProperties(check))
                {
                    if (!IsClrProperty(check, prop)) continue;
                    object? value, blankValue;
                    try { value = prop.GetValue(check); blankValue = prop.GetValue(blank); }
                    catch { continue; }
                    if (Equals(value, blankValue)) continue;
                    alias = prop.Name;
                    break;
                }
            }
            catch { }
            // A key the fresh builder rejects, or one that changes no typed property, keeps the
            // name it was written with.
            var name = alias ?? key;
            // A value found in the first loop wins over an alias found here, so no reported
            // parameter is overwritten.
            if (!parameters.ContainsKey(name)) parameters[name] = text;
        }

        return parameters;
    }

    /// <summary>Only the writable, strongly typed properties of a connection string builder</summary>
    private static bool IsClrProperty(DbConnectionStringBuilder builder, PropertyDescriptor prop)
    {
        // Descriptors hidden from browsing, read-only ones and the whole ConnectionString are
        // never treated as parameters.
        if (!prop.IsBrowsable || prop.IsReadOnly || prop.Name == "ConnectionString") return false;
        if (prop.Name is "Keys" or "Values" or "Count" or "IsFixedSize" or "IsReadOnly" or "BrowsableConnectionString")
            return false;
        // Only the strongly typed CLR properties: 'Keys', 'Values', 'Item[]' and the other indexers
        // have to be skipped
        var clr = builder.GetType().GetProperty(prop.Name);
        // The descriptor must match a public, writable, non-indexed property of the concrete
        // builder type; keys the builder exposes only through its dictionary fail this check.
        return clr != null && clr.CanWrite && clr.GetIndexParameters().Length == 0;
    }

    /// <summary>
    /// The name alone decides: anything containing 'password' in any case, such as 'SshPassword',
    /// or exactly 'pwd' counts, and ConnectionsStore.Save uses this to keep a stored secret that
    /// came back empty.
    /// </summary>
    public static bool IsPasswordName(string name) =>
        name.Contains("password", StringComparison.OrdinalIgnoreCase) ||
        name.Equals("pwd", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// The text is lower-cased first, so 'YES' or 'On' also work; anything outside the two lists
    /// throws with the parameter name.
    /// </summary>
    private static bool ParseBool(string text, string name) => text.ToLowerInvariant() switch
    {
        "true" or "yes" or "on" or "sí" or "si" or "1" => true,
        "false" or "no" or "off" or "0" => false,
        _ => throw new ArgumentException($"{name}: '{text}' is not a boolean")
    };

    /// <summary>ODBC keys the builder hides, but the driver accepts</summary>
    private static readonly string[] OdbcFreeKeys = { "Uid", "Pwd", "Server", "Database", "Trusted_Connection" };
}
