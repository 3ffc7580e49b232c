/*
 * Prepares the report engine's font handling at startup and reports which native text libraries
 * loaded. ConfigureFonts registers the own fonts folder with the engine and, outside Windows,
 * initializes Fontconfig and adds the folder there too. FontStatus probes Fontconfig, the HarfBuzz
 * subsetter, HarfBuzz shaping and ICU, and returns their state with family and file counts for the
 * fonts page.
 */
using HarfBuzzSharp;
using Microsoft.Extensions.Logging;
using Ixrevo.Drawing;
using Ixrevo.Reporting;

namespace Ixrevo.Designer.Server;

/// <summary>
/// Bootstrap of the report engine itself (a single entry point independent of the hosting):
/// - fonts: its own folder (if any) + the host's fonts on Linux/macOS (Fontconfig).
/// </summary>
public static class EngineSetup
{
    /// <summary>
    /// Configure the engine's fonts: the own fonts folder, if it exists, is added to the engine's
    /// font directories and, outside Windows, to Fontconfig.
    /// </summary>
    public static void ConfigureFonts(string? fontsFolder, ILogger logger)
    {
        // The folder is added to the engine's extra directories only if it exists and is not
        // listed yet, so repeated calls add it once.
        if (!string.IsNullOrEmpty(fontsFolder) && Directory.Exists(fontsFolder))
        {
            var extra = FontInfoFt.ExtraFontDirectories;
            if (!extra.Contains(fontsFolder))
                extra.Add(fontsFolder);
        }
        if (!OperatingSystem.IsWindows())
        {
            FontConfig.Init();
            // Fontconfig gets the folder whenever the path is non-empty, without the existence
            // check made above.
            if (!string.IsNullOrEmpty(fontsFolder))
                FontConfig.AddApplicationFontDirectory(fontsFolder);
        }
        logger.LogInformation("Report engine fonts ready. Own fonts: {Fonts} ({Count} files)", fontsFolder ?? "(none)", OwnFontFiles(fontsFolder));
    }

    /// <summary>Whether each font library loaded, for the fonts management page.</summary>
    public static object FontStatus(string? fontsFolder)
    {
        FontConfig.Init();
        HbSubset.Init();
        bool harfBuzz = false;
        // Creating a HarfBuzz buffer is the probe: if it throws, the exception is swallowed and
        // shaping reports false. ICU is probed the same way, leaving the version null on failure.
        try { using var buffer = new HarfBuzzSharp.Buffer(); harfBuzz = true; }
        catch { }
        string? lang = null;
        try
        {
            Icu.Wrapper.Init();
            lang = Icu.Wrapper.IcuVersion;
        }
        catch { }
        return new
        {
            fontconfig = FontConfig.Available,
            fontconfigLibrary = FontConfig.LibraryName,
            shaping = harfBuzz,
            subset = HbSubset.Available,
            subsetLibrary = HbSubset.LibraryName,
            icu = lang != null,
            icuVersion = lang,
            systemFamilies = FontConfig.ListFamilies(false).Length,
            ownFolder = fontsFolder,
            ownFiles = OwnFontFiles(fontsFolder),
            ownFamilies = FontConfig.ListFamilies(true)
        };
    }

    private static readonly string[] FontExtensions = {".ttf", ".otf", ".ttc", ".otc", ".pfb"};

    /// <summary>Font files of the own fonts folder, counted for display.</summary>
    private static int OwnFontFiles(string? folder)
    {
        if (string.IsNullOrEmpty(folder) || !Directory.Exists(folder))
            return 0;
        // All subfolders are searched, and extensions are compared in lower case, so "Serif.TTF"
        // counts while a ".woff" file does not.
        return Directory.EnumerateFiles(folder, "*", SearchOption.AllDirectories)
            .Count(f => FontExtensions.Contains(Path.GetExtension(f).ToLowerInvariant()));
    }
}
