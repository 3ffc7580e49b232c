/*
 * Turns the agent's catalog into a local schema file. Table names are read once, trimmed, merged
 * without regard to case and sorted. Then the columns and foreign keys of each wanted table are
 * fetched, with at most four tables in flight. One progress tracker serves the whole run, and all
 * calls to it go through a single lock. GenerateAsync builds a whole file, ReadTableDetailsAsync
 * reads a chosen subset, and ReadColumnsAsync reads only the tables an existing file still lacks
 * and merges them in.
 */
using System.Globalization;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;
public static class AgentCatalogReader
{
	public const int Parallelism = 4;
	/// <summary>
	/// The data type comes from the resolved .NET type when there is one, otherwise from the
	/// declared text through LooseType. DetectedType prefers the declared text, then the resolved
	/// full name, then the raw .NET name.
	/// </summary>
	public static LocalSchemaColumn ToColumn(AgentCatalogColumn c)
	{
		Type? t = TypeOf(c.DetectedNetType);
		var declared = (c.DeclaredDbType ?? "").Trim();
		var column = new LocalSchemaColumn
		{
			Name = (c.Name ?? "").Trim(),
			IsPrimaryKey = c.IsPrimaryKey,
			DataType = t != null
				? DatabaseCatalogReader.CloudType(t)
				: DatabaseCatalogReader.LooseType(declared),
			DetectedType = declared.Length > 0 ? declared : t?.FullName ?? c.DetectedNetType ?? ""
		};
		// The declared type can refine what the .NET type alone tells: a timestamp
		// declared as a date, or a string declared as long text.
		if (t != null && declared.Length > 0)
		{
			string loose = DatabaseCatalogReader.LooseType(declared);
			// Only these two narrowings apply. For example, if the .NET type gives String and
			// LooseType maps the declared text to TextLong, the column becomes TextLong. Any other
			// disagreement keeps the type taken from .NET.
			if ((column.DataType == "TimeStamp" && loose == "Date")
				|| (column.DataType == "String" && loose == "TextLong"))
			{
				column.DataType = loose;
			}
		}
		return column;
	}
	static Type? TypeOf(string? name)
	{
		if (string.IsNullOrWhiteSpace(name))
		{
			return null;
		}
		// With throwOnError false, an unknown name yields null, but some malformed or unloadable
		// names can still throw. The catch turns those into null as well.
		try
		{
			return Type.GetType(name.Trim(), false);
		}
		catch
		{
			return null;
		}
	}
	public static async Task<LocalSchemaFile> GenerateAsync(IAgentCatalog catalog, long hubDatabaseId, string apiKey, string alias, string dialect, LocalSchemaFile? previous, int largeCatalogThreshold, IProgress<DatabaseReadProgress>? progress, CancellationToken ct)
	{
		var tracker = new DatabaseReadTracker(progress);
		// For example, with a threshold of 500 and 800 names, only the names found in the previous
		// file's TablesToRead are read. A threshold of zero or less reads every table.
		List<string> names = await TableNamesAsync(catalog, hubDatabaseId, apiKey, tracker, ct);
		// Every table read costs detail requests; past the threshold only the tables
		// the previous file had read are read again, the rest are marked unread.
		var reuse = largeCatalogThreshold > 0 && names.Count > largeCatalogThreshold
			? new HashSet<string>(LocalSchemaStore.TablesToRead(previous), StringComparer.OrdinalIgnoreCase)
			: null;
		// The agent's catalog carries no comment and no size, so these stay null.
		var tables = names.Select(n => new LocalSchemaTable { Name = n }).ToList();
		var wanted = new List<LocalSchemaTable>();
		foreach (LocalSchemaTable t in tables)
		{
			if (reuse == null || reuse.Contains(t.Name))
			{
				wanted.Add(t);
			}
			else
			{
				// The table stays in the file but records that its columns were not fetched, so
				// they can be read on demand later.
				t.ColumnsRead = false;
			}
		}
		await ReadDetailsAsync(catalog, hubDatabaseId, apiKey, wanted, tracker, ct);
		// A cancelled run produces no file, even if every request had already finished.
		ct.ThrowIfCancellationRequested();
		tracker.Finish();
		// The alias is trimmed and upper-cased, a blank dialect becomes Default, and the UTC time
		// is kept to whole seconds in the invariant culture.
		return new LocalSchemaFile
		{
			Alias = (alias ?? "").Trim().ToUpperInvariant(),
			Dialect = string.IsNullOrWhiteSpace(dialect) ? "Default" : dialect.Trim(),
			GeneratedUtc = DateTime.UtcNow.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", CultureInfo.InvariantCulture),
			Tables = tables
		};
	}
	// Columns and references of the requested tables only, four at a time. Names
	// the agent did not report are skipped.
	public static async Task<List<LocalSchemaTable>> ReadTableDetailsAsync(IAgentCatalog catalog, long hubDatabaseId, string apiKey, IEnumerable<string> tables, IProgress<DatabaseReadProgress>? progress, CancellationToken ct)
	{
		var asked = new HashSet<string>((tables ?? Enumerable.Empty<string>()).Where(n => !string.IsNullOrWhiteSpace(n)).Select(n => n.Trim()), StringComparer.OrdinalIgnoreCase);
		if (asked.Count == 0)
		{
			return new List<LocalSchemaTable>();
		}
		var tracker = new DatabaseReadTracker(progress);
		List<string> names = await TableNamesAsync(catalog, hubDatabaseId, apiKey, tracker, ct);
		// Results follow the agent's spelling and sorted order, not the caller's. Requested names
		// the agent does not know simply drop out.
		List<LocalSchemaTable> result = names.Where(asked.Contains).Select(n => new LocalSchemaTable { Name = n }).ToList();
		await ReadDetailsAsync(catalog, hubDatabaseId, apiKey, result, tracker, ct);
		ct.ThrowIfCancellationRequested();
		tracker.Finish();
		return result;
	}
	// The columns of the tables the file still lacks, merged in. Nothing is fetched
	// when the file is already complete.
	public static async Task<List<string>> ReadColumnsAsync(LocalSchemaFile file, IAgentCatalog catalog, long hubDatabaseId, string apiKey, IEnumerable<string> tables, IProgress<DatabaseReadProgress>? progress, CancellationToken ct)
	{
		List<string> unread = LocalSchemaStore.UnreadTables(file, tables);
		if (unread.Count == 0)
		{
			return new List<string>();
		}
		List<LocalSchemaTable> read = await ReadTableDetailsAsync(catalog, hubDatabaseId, apiKey, unread, progress, ct);
		ct.ThrowIfCancellationRequested();
		return LocalSchemaStore.MergeColumns(file, read);
	}
	static async Task<List<string>> TableNamesAsync(IAgentCatalog catalog, long hubDatabaseId, string apiKey, DatabaseReadTracker tracker, CancellationToken ct)
	{
		ct.ThrowIfCancellationRequested();
		// The tracker is always told Connecting, then Executing, then Fetched with the number of
		// names.
		tracker.Connecting();
		tracker.Executing();
		// Names differing only in case count as one table; the list is sorted
		// without regard to case.
		List<string> names = (await catalog.ReadTablesAsync(hubDatabaseId, apiKey, ct))
			.Where(n => !string.IsNullOrWhiteSpace(n))
			.Select(n => n.Trim())
			.Distinct(StringComparer.OrdinalIgnoreCase)
			.OrderBy(n => n, StringComparer.OrdinalIgnoreCase)
			.ToList();
		tracker.Fetched(names.Count);
		return names;
	}
	static async Task ReadDetailsAsync(IAgentCatalog catalog, long hubDatabaseId, string apiKey, List<LocalSchemaTable> tables, DatabaseReadTracker tracker, CancellationToken ct)
	{
		if (tables.Count == 0)
		{
			return;
		}
		// Up to four tasks report progress at once, so the lock makes those tracker calls take
		// turns.
		object gate = new object();
		Action<Action<DatabaseReadTracker>> step = act =>
		{
			lock (gate)
			{
				act(tracker);
			}
		};
		using var throttle = new SemaphoreSlim(Parallelism);
		await Task.WhenAll(tables.Select(async table =>
		{
			// The wait sits outside the try, so a wait cancelled before it takes a slot never
			// releases one. All tasks are created at once, and the semaphore only limits how many
			// run.
			await throttle.WaitAsync(ct);
			try
			{
				step(x => x.Executing());
				List<AgentCatalogColumn> columns = await catalog.ReadColumnsAsync(hubDatabaseId, apiKey, table.Name, ct);
				// Columns are kept in ordinal order, and any whose name trims to empty are
				// dropped. A failed request faults the whole read, while tables already filled
				// keep their results.
				table.Columns = columns.OrderBy(c => c.OrdinalPosition).Select(ToColumn).Where(c => c.Name.Length > 0).ToList();
				step(x => x.Fetched(table.Columns.Count));
				step(x => x.Executing());
				List<LocalSchemaForeignKey> keys = await catalog.ReadForeignKeysAsync(hubDatabaseId, apiKey, table.Name, ct);
				// Keys with a blank target table are discarded.
				table.ForeignKeys = keys.Where(k => !string.IsNullOrWhiteSpace(k.TargetTable)).ToList();
				step(x => x.Fetched(table.ForeignKeys.Count));
			}
			finally
			{
				throttle.Release();
			}
		}).ToList());
	}
}
