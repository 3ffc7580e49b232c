/*
 * Parses the samples.ini manifest beside the installed sample reports into SampleEntry records for
 * a listing. Load reads the file into ordered sections of keys, then Normalize reduces the browser
 * language to its base code and Localized picks the per-language text or the English one for each
 * section. Sections that do not name an existing .rep file in the folder are dropped, so the list
 * shows only reports that are on disk.
 */
using System.Text;

namespace Ixrevo.Server.Configuration;

/// One report the samples.ini manifest lists.
public sealed record SampleEntry(string File, string Title, string Description, string Thumbnail, string? Prompt = null);

/// Reads the samples.ini manifest that ships next to the installed reports: titles and
/// About text in English, overridden per key by the base language of the visitor's
/// browser ({xx}), English otherwise.
public static class SampleCatalog
{
    /// The reports the manifest lists, in manifest order (no manifest, no reports).
    /// The language is the browser's Accept-Language ("es-ES", "gl"); anything that does
    /// not match simply leaves the English texts.
    public static IReadOnlyList<SampleEntry> Load(string folder, string? language)
    {
        var manifest = Path.Combine(folder, "samples.ini");
        if (!File.Exists(manifest))
        {
            return Array.Empty<SampleEntry>();
        }

        // One section is one report, named by its file: Title= / Title.xx=, Description= / Description.xx=, Thumbnail=, Prompt=.
        var sections = new List<(string Name, Dictionary<string, string> Keys)>();
        // Keys that appear before the first [section] have no dictionary to go into and are
        // ignored.
        Dictionary<string, string>? current = null;
        foreach (var raw in File.ReadAllLines(manifest, Encoding.UTF8))
        {
            var line = raw.Trim();
            if (line.Length == 0 || line.StartsWith(';') || line.StartsWith('#'))
            {
                continue;
            }
            if (line.StartsWith('[') && line.EndsWith(']'))
            {
                current = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                sections.Add((line[1..^1].Trim(), current));
                continue;
            }
            // Requiring separator > 0 skips lines that start with "=", since they have no key; a
            // key repeated in one section keeps its last value.
            var separator = line.IndexOf('=');
            if (separator > 0 && current is not null)
            {
                current[line[..separator].Trim()] = line[(separator + 1)..].Trim();
            }
        }

        // Browsers send tags as "es-ES"; the manifest keys are the plain language ("es").
        var code = Normalize(language);
        var reports = new List<SampleEntry>();
        foreach (var (name, keys) in sections)
        {
            // A name with a slash or backslash could reach outside the folder, so only plain .rep
            // file names that exist in the folder become entries.
            if (name.IndexOfAny(['/', '\\']) >= 0
                || !name.EndsWith(".rep", StringComparison.OrdinalIgnoreCase)
                || !File.Exists(Path.Combine(folder, name)))
            {
                continue;
            }
            var thumbnail = keys.GetValueOrDefault("Thumbnail");
            // A thumbnail that is named but missing on disk becomes null; backslashes in a kept
            // one are turned into forward slashes below.
            if (string.IsNullOrEmpty(thumbnail) || !File.Exists(Path.Combine(folder, thumbnail)))
            {
                thumbnail = null;
            }
            var prompt = keys.GetValueOrDefault("Prompt");
            reports.Add(new SampleEntry(
                name,
                Localized(keys, "Title", code) ?? Path.GetFileNameWithoutExtension(name),
                Localized(keys, "Description", code) ?? "",
                thumbnail?.Replace('\\', '/'),
                string.IsNullOrWhiteSpace(prompt) ? null : prompt));
        }
        return reports;
    }

    /// The base lowercase language from an Accept-Language or ?lang= value: "es-ES" and
    /// "es" both give "es"; null when there is nothing usable (English).
    public static string? Normalize(string? language)
    {
        if (string.IsNullOrWhiteSpace(language))
        {
            return null;
        }
        // Only the first (preferred) tag, quality values left out.
        var tag = language.Split(',')[0].Split(';')[0].Trim();
        var cut = tag.IndexOfAny(['-', '_']);
        if (cut > 0)
        {
            tag = tag[..cut];
        }
        return tag.Length == 0 ? null : tag.ToLowerInvariant();
    }

    private static string? Localized(Dictionary<string, string> keys, string key, string? language)
    {
        // English needs no override; with "es", a non-empty Title.es wins, an empty one falls back
        // to Title, and an empty Title gives null so Load uses the file name.
        if (language is not null && language != "en" && keys.TryGetValue(key + "." + language, out var text) && text.Length > 0)
        {
            return text;
        }
        return keys.TryGetValue(key, out text) && text.Length > 0 ? text : null;
    }
}
