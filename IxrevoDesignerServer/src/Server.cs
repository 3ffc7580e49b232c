/*
 * Keeps report layouts as .rep files under one folder per alias, with the folders supplied by
 * IReportFolders. Every file operation first maps alias and path through ResolveFile, which keeps
 * it inside the alias folder and gives the normalized relative path used in results and error
 * messages. Save, Delete and Rename take a per-file lock from LockFor, and Save and Delete copy
 * the current file into a hidden .versions folder before changing it. Concurrent edits are caught
 * through ETagOf: a client saves with the tag it last read, and a mismatch raises a conflict.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Options;

namespace Ixrevo.Designer.Server
{
    /// <summary>Options for the folder-backed report store.</summary>
    public sealed class FolderReportStoreOptions
    {
        /// <summary>Last saved versions kept per report, in a hidden folder beside it. 0 = versioning off.</summary>
        public int VersionsToKeep { get; set; } = 10;
    }

    /// <summary>
    /// Reports stored as .rep files under a configured folder per alias.
    /// Sub-folders are listed as folders; .rep files as reports.
    /// </summary>
    public sealed class FolderReportStore : IReportStore
    {
        /// <summary>
        /// ResolveFile appends this to paths that lack it, and it also serves as the listing filter
        /// and the version file suffix.
        /// </summary>
        const string Extension = ".rep";
        /// <summary>
        /// ResolveFile refuses this as a path segment, and BuildNode hides it along with every
        /// other folder whose name starts with a dot.
        /// </summary>
        const string VersionsFolder = ".versions";

        readonly IReportFolders _folders;
        readonly int _versionsToKeep;
        readonly ILogger<FolderReportStore> _logger;

        public FolderReportStore(IReportFolders folders, IOptions<FolderReportStoreOptions> options,
            ILogger<FolderReportStore> logger)
        {
            _folders = folders;
            // A negative setting is clamped to 0, which makes KeepVersion return at once.
            _versionsToKeep = Math.Max(0, options.Value.VersionsToKeep);
            _logger = logger;
        }

        //---------------------------------------------------------------- listing

        public IReadOnlyList<string> ListAliases() =>
            _folders.Aliases().OrderBy(k => k, StringComparer.OrdinalIgnoreCase).ToList();

        public ReportFolderNode GetTree(string alias)
        {
            var root = AliasRoot(alias);
            // The root node gets an empty name and path, and child paths are built from it with
            // forward slashes.
            return BuildNode(root, root, "");
        }

        //---------------------------------------------------------------- files

        public StoredReport Open(string alias, string path)
        {
            // ResolveFile throws for a bad alias or path before any disk access.
            var file = ResolveFile(alias, path, out var relative);
            if (!File.Exists(file))
                throw new ReportNotFoundException(relative);
            // The tag is computed from the same bytes that are returned, so a client that saves
            // them back unchanged sends a matching tag.
            var bytes = File.ReadAllBytes(file);
            return new StoredReport
            {
                Alias = alias,
                Path = relative,
                Content = bytes,
                ETag = StoredReport.ETagOf(bytes),
                ModifiedUtc = File.GetLastWriteTimeUtc(file)
            };
        }

        public StoredReport Save(string alias, string path, byte[] content, string? expectedETag)
        {
            var file = ResolveFile(alias, path, out var relative);
            // Missing parent folders are created outside the lock, so a first save into a new
            // sub-folder works.
            Directory.CreateDirectory(Path.GetDirectoryName(file)!);
            // exclusive for the whole read-check-write, so two saves can never
            // both pass the version check
            lock (LockFor(file))
            {
                var exists = File.Exists(file);
                // A null tag means create-new, and any other tag means overwrite-if-unchanged.
                // Saving with the tag from Open succeeds once; a second save with that same old
                // tag then fails, because the content hash on disk has changed.
                if (expectedETag == null)
                {
                    // saving as new: must not overwrite an existing report
                    if (exists)
                        throw new ReportStoreConflictException(relative);
                }
                else
                {
                    if (!exists)
                        throw new ReportNotFoundException(relative);
                    // The current file is hashed again under the lock and compared exactly with
                    // the caller's tag.
                    if (!string.Equals(StoredReport.ETagOf(File.ReadAllBytes(file)), expectedETag,
                        StringComparison.Ordinal))
                        throw new ReportStoreConflictException(relative);
                    // A version is kept only on overwrite and only after the check passes, so a
                    // refused save adds no version.
                    KeepVersion(file);
                }

                // write beside the report under a unique temp name and move it
                // into place, so a crash mid-write never leaves a truncated .rep
                var tmp = file + ".tmp-" + Guid.NewGuid().ToString("N");
                // The temp file is created in the report's own folder, so the move that follows
                // stays on the same volume.
                File.WriteAllBytes(tmp, content);
                File.Move(tmp, file, overwrite: true);
            }

            // The returned tag is computed from the written content, so it matches what Open would
            // now report.
            return new StoredReport
            {
                Alias = alias,
                Path = relative,
                Content = content,
                ETag = StoredReport.ETagOf(content),
                ModifiedUtc = File.GetLastWriteTimeUtc(file)
            };
        }

        public void Delete(string alias, string path)
        {
            var file = ResolveFile(alias, path, out var relative);
            lock (LockFor(file))
            {
                if (!File.Exists(file))
                    throw new ReportNotFoundException(relative);
                // With versioning on, a deleted report can still be recovered from its .versions
                // folder.
                KeepVersion(file);
                File.Delete(file);
            }
        }

        public void Rename(string alias, string path, string newPath)
        {
            var file = ResolveFile(alias, path, out var relative);
            // Both paths pass the same checks, so a rename can move a report into another
            // sub-folder but never out of the alias folder or into .versions.
            var target = ResolveFile(alias, newPath, out var newRelative);
            // same per-report lock keys as Save/Delete: a rename must not race a
            // concurrent save or delete and unlink a report still being edited
            // The target is locked too, taking the two locks in a fixed order.
            var first = string.Compare(file, target, StringComparison.OrdinalIgnoreCase) <= 0 ? file : target;
            var second = ReferenceEquals(first, file) ? target : file;
            lock (LockFor(first))
            lock (LockFor(second))
            {
                if (!File.Exists(file))
                    throw new ReportNotFoundException(relative);
                // An existing target is never overwritten.
                if (File.Exists(target))
                    throw new ReportStoreConflictException(newRelative);
                Directory.CreateDirectory(Path.GetDirectoryName(target)!);
                File.Move(file, target);
            }
        }

        //---------------------------------------------------------------- versions

        /// <summary>Keeps the current version of a report before it is overwritten or deleted.</summary>
        void KeepVersion(string file)
        {
            if (_versionsToKeep == 0) return;
            try
            {
                var dir = Path.Combine(Path.GetDirectoryName(file)!, VersionsFolder);
                Directory.CreateDirectory(dir);
                // The stamp has a fixed width and goes down to the millisecond, so ordinal name
                // order equals time order. Sales.rep is copied to .versions/Sales.<stamp>.rep, and
                // a second copy in the same millisecond replaces the first.
                var stamp = DateTime.UtcNow.ToString("yyyyMMddHHmmssfff");
                var name = Path.GetFileNameWithoutExtension(file);
                File.Copy(file, Path.Combine(dir, name + "." + stamp + Extension), true);

                // prune the oldest, keeping the configured number
                var old = Directory.GetFiles(dir, name + ".*.rep")
                    .Where(f => Path.GetFileName(f).Length == name.Length + 1 + stamp.Length + Extension.Length)
                    .OrderByDescending(f => f, StringComparer.Ordinal).Skip(_versionsToKeep);
                // Copies are sorted newest first and the first _versionsToKeep are skipped. With
                // 10 kept and 11 copies, only the oldest is deleted.
                foreach (var f in old)
                    File.Delete(f);
            }
            catch (Exception ex)
            {
                // The failure is logged and not rethrown, so the save or delete still goes ahead
                // without its version copy.
                _logger.LogWarning("Could not keep a version of {File}: {Message}", file, ex.Message);
            }
        }

        /// <summary>One lock object per report file, kept for the life of the process.</summary>
        static readonly Dictionary<string, object> Locks = new(StringComparer.OrdinalIgnoreCase);

        static object LockFor(string file)
        {
            // Lookup and insert happen under one lock, so callers for the same file always get the
            // same object. Keys are full paths compared case-insensitively.
            lock (Locks)
                return Locks.TryGetValue(file, out var l) ? l : Locks[file] = new object();
        }

        //---------------------------------------------------------------- paths

        string AliasRoot(string alias)
        {
            // A null alias is reported as an empty name.
            if (string.IsNullOrWhiteSpace(alias))
                throw new UnknownAliasException(alias ?? "");
            // A null folder from the provider means the alias is unknown.
            return _folders.FolderOf(alias) ?? throw new UnknownAliasException(alias);
        }

        /// <summary>
        /// Maps an alias + relative path to a full file path, refusing anything
        /// that escapes the alias folder (or a hidden/version folder).
        /// </summary>
        string ResolveFile(string alias, string? path, out string relative)
        {
            var root = AliasRoot(alias);
            // For example, "\Sales\Q1 " becomes "Sales/Q1" here and "Sales/Q1.rep" after the
            // extension step.
            var p = (path ?? "").Replace('\\', '/').Trim().TrimStart('/');
            if (p.Length == 0)
                throw new ArgumentException("A report path is required.");
            if (!p.EndsWith(Extension, StringComparison.OrdinalIgnoreCase))
                p += Extension;
            // Segment check: "a//b", "./x", "../x" and ".versions/x" are all refused.
            if (p.Split('/').Any(s => s == ".." || s == "." || s.Length == 0
                || s.Equals(VersionsFolder, StringComparison.OrdinalIgnoreCase)))
                throw new ArgumentException("Invalid report path.");

            var full = Path.GetFullPath(Path.Combine(root, p.Replace('/', Path.DirectorySeparatorChar)));
            // The root gets a trailing separator, so a sibling folder whose name merely begins
            // with the root's name fails the prefix test.
            var rootFull = root.EndsWith(Path.DirectorySeparatorChar) ? root : root + Path.DirectorySeparatorChar;
            if (!full.StartsWith(rootFull, StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("Invalid report path.");
            // The relative path is always the normalized form with forward slashes and the
            // extension, and results and exceptions report this form.
            relative = p;
            return full;
        }

        static ReportFolderNode BuildNode(string root, string folder, string relative)
        {
            var node = new ReportFolderNode
            {
                Name = relative.Length == 0 ? "" : Path.GetFileName(folder),
                Path = relative
            };
            // Sub-folders are listed first, sorted case-insensitively, and each is built
            // recursively with its own relative path.
            foreach (var dir in Directory.EnumerateDirectories(folder).OrderBy(d => d, StringComparer.OrdinalIgnoreCase))
            {
                var name = Path.GetFileName(dir);
                // hidden folders (.versions) are not shown in the tree
                if (name.StartsWith('.'))
                    continue;
                node.Folders.Add(BuildNode(root, dir, Combine(relative, name)));
            }
            // Only this folder's own .rep files are matched here; deeper files come from the
            // recursive calls, and files in hidden folders are never reached.
            foreach (var file in Directory.EnumerateFiles(folder, "*" + Extension)
                .OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
            {
                var info = new FileInfo(file);
                // Name drops the extension, but Path keeps it, so the Path can go straight back
                // into Open.
                node.Reports.Add(new ReportEntry
                {
                    Name = Path.GetFileNameWithoutExtension(file),
                    Path = Combine(relative, info.Name),
                    Size = info.Length,
                    ModifiedUtc = info.LastWriteTimeUtc
                });
            }
            return node;
        }

        /// <summary>
        /// Always joins with a forward slash whatever the platform separator, matching what
        /// ResolveFile accepts.
        /// </summary>
        static string Combine(string relative, string name) =>
            relative.Length == 0 ? name : relative + "/" + name;
    }

    /// <summary>A folder and its content, as shown in the report browser tree.</summary>
    public sealed class ReportFolderNode
    {
        public string Name { get; init; } = "";
        public string Path { get; init; } = "";
        public List<ReportFolderNode> Folders { get; init; } = new();
        public List<ReportEntry> Reports { get; init; } = new();
    }

    /// <summary>A report, by name and path only — open it to get its content.</summary>
    public sealed class ReportEntry
    {
        public string Name { get; init; } = "";
        public string Path { get; init; } = "";
        public long Size { get; init; }
        public DateTime ModifiedUtc { get; init; }
    }

    /// <summary>A report read from or written to the store.</summary>
    public sealed class StoredReport
    {
        public string Alias { get; init; } = "";
        public string Path { get; init; } = "";
        public byte[] Content { get; init; } = Array.Empty<byte>();
        /// <summary>Version token: a hash of the content.</summary>
        public string ETag { get; init; } = "";
        public DateTime ModifiedUtc { get; init; }

        /// <summary>
        /// Takes the first 24 hex digits of the SHA-256, lowercased. Equal content always gives an
        /// equal tag, whatever the file times.
        /// </summary>
        public static string ETagOf(byte[] content) =>
            Convert.ToHexString(SHA256.HashData(content))[..24].ToLowerInvariant();
    }

    /// <summary>Thrown when a save finds the report changed (or existing, when saving as new).</summary>
    public sealed class ReportStoreConflictException : Exception
    {
        public ReportStoreConflictException(string path) : base(
            "'" + path + "' was modified by someone else; reload it before saving.") { }
    }

    /// <summary>Thrown when there is no such report.</summary>
    public sealed class ReportNotFoundException : Exception
    {
        public ReportNotFoundException(string path) : base("'" + path + "' does not exist.") { }
        public ReportNotFoundException(string path, string message) : base(message) { }
    }

    /// <summary>Thrown when the alias is not configured.</summary>
    public sealed class UnknownAliasException : Exception
    {
        public UnknownAliasException(string alias) : base("Alias '" + alias + "' is not configured.") { }
    }

    /// <summary>
    /// Settings for reports stored in database tables: the connection to use,
    /// the report and group table names and the maximum report name length.
    /// </summary>
    public sealed class ReportLibrary
    {
        /// <summary>
        /// Required, so it must be set when the settings are created.
        /// </summary>
        public required Func<DbConnection> CreateConnection { get; init; }
        public string ReportTable { get; init; } = "REPMAN_REPORTS";
        public string GroupsTable { get; init; } = "REPMAN_GROUPS";
        /// <summary>
        /// Set to 50 unless configured otherwise.
        /// </summary>
        public int MaxNameLength { get; init; } = 50;
    }
}
