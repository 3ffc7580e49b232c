/*
 * Declares the report store's operations and where libraries come from: IReportLibraries maps an
 * alias to a table-backed ReportLibrary, IReportFolders maps one to a folder path, and
 * IDesignerHostParameters carries a request's named parameter values.
 */
namespace Ixrevo.Designer.Server;

public interface IReportStore
{
    IReadOnlyList<string> ListAliases();
    ReportFolderNode GetTree(string alias);
    StoredReport Open(string alias, string path);
    /// <param name="expectedETag">null: only a new report, or one without a template yet, is
    /// written. Otherwise the stored template must still have this tag.</param>
    StoredReport Save(string alias, string path, byte[] content, string? expectedETag);
    void Delete(string alias, string path);
    void Rename(string alias, string path, string newPath);
}

/// <summary>
/// A null from LibraryOf is what TableReportStore turns into UnknownAliasException.
/// </summary>
public interface IReportLibraries
{
    IEnumerable<string> Aliases();

    /// <summary>The library a connection alias names, or null when the alias is unknown.</summary>
    ReportLibrary? LibraryOf(string alias);
}

/// <summary>The host's report parameters of one design request.</summary>
public interface IDesignerHostParameters
{
    /// <summary>The host's report parameters by name.</summary>
    IReadOnlyDictionary<string, object> Values { get; }
}

/// <summary>
/// The report folders offered under connection aliases.
/// </summary>
public interface IReportFolders
{
    IEnumerable<string> Aliases();

    /// <summary>The relative '/'-separated folder of an alias; null when the alias is unknown.</summary>
    string? FolderOf(string alias);
}
