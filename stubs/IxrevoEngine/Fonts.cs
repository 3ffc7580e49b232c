/*
 * Stand-in for the report engine's font bootstrap (Ixrevo.Drawing: FontInfoFt, FontConfig,
 * HbSubset; Icu.Wrapper), with the members the designer server calls. Each reports what it really
 * finds on this machine: Fontconfig through libfontconfig, the HarfBuzz subsetter and ICU by
 * loading their native libraries.
 */
using System.Runtime.InteropServices;

namespace Ixrevo.Drawing
{
    public static class FontInfoFt
    {
        /// Folders searched for fonts besides the system ones.
        public static List<string> ExtraFontDirectories { get; } = new();
    }

    public static class FontConfig
    {
        public const string LibraryName = "libfontconfig.so.1";
        private static bool _initialized;
        public static bool Available { get; private set; }

        [DllImport(LibraryName)] private static extern int FcInit();
        [DllImport(LibraryName)] private static extern int FcConfigAppFontAddDir(IntPtr config, string dir);
        [DllImport(LibraryName)] private static extern IntPtr FcConfigGetFonts(IntPtr config, int set);
        [DllImport(LibraryName)] private static extern IntPtr FcPatternCreate();
        [DllImport(LibraryName)] private static extern IntPtr FcObjectSetBuild(string first, IntPtr end);
        [DllImport(LibraryName)] private static extern IntPtr FcFontList(IntPtr config, IntPtr pattern, IntPtr objects);
        [DllImport(LibraryName)] private static extern int FcPatternGetString(IntPtr pattern, string obj, int n, out IntPtr value);
        [DllImport(LibraryName)] private static extern void FcFontSetDestroy(IntPtr set);

        public static void Init()
        {
            if (_initialized) return;
            _initialized = true;
            try { Available = FcInit() != 0; }
            catch (Exception ex) when (ex is DllNotFoundException or EntryPointNotFoundException) { Available = false; }
        }

        public static void AddApplicationFontDirectory(string folder)
        {
            if (Available) FcConfigAppFontAddDir(IntPtr.Zero, folder);
        }

        /// Family names of the system fonts, or of the fonts added by the application.
        public static string[] ListFamilies(bool applicationOnly)
        {
            if (!Available) return Array.Empty<string>();
            IntPtr set = applicationOnly
                ? FcConfigGetFonts(IntPtr.Zero, 1)
                : FcFontList(IntPtr.Zero, FcPatternCreate(), FcObjectSetBuild("family", IntPtr.Zero));
            if (set == IntPtr.Zero) return Array.Empty<string>();
            // FcFontSet: int nfont; int sfont; FcPattern **fonts
            int count = Marshal.ReadInt32(set);
            IntPtr fonts = Marshal.ReadIntPtr(set, 8);
            var families = new SortedSet<string>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < count; i++)
                if (FcPatternGetString(Marshal.ReadIntPtr(fonts, i * IntPtr.Size), "family", 0, out var name) == 0)
                    families.Add(Marshal.PtrToStringUTF8(name) ?? "");
            if (!applicationOnly) FcFontSetDestroy(set);
            return families.ToArray();
        }
    }

    public static class HbSubset
    {
        public static string LibraryName { get; private set; }
        public static bool Available => LibraryName != null;

        public static void Init()
        {
            foreach (var name in new[] { "libHarfBuzzSharp", "libharfbuzz-subset.so.0" })
                if (NativeLibrary.TryLoad(name, typeof(HbSubset).Assembly, null, out var lib) && NativeLibrary.TryGetExport(lib, "hb_subset_or_fail", out _))
                {
                    LibraryName = name;
                    return;
                }
        }
    }
}

namespace Icu
{
    public static class Wrapper
    {
        public static string IcuVersion { get; private set; }

        /// Finds the ICU common library the system has; its version is the number in its name.
        public static void Init()
        {
            for (int version = 90; version >= 50 && IcuVersion == null; version--)
                if (NativeLibrary.TryLoad($"libicuuc.so.{version}", out _))
                    IcuVersion = version.ToString();
            if (IcuVersion == null)
                throw new DllNotFoundException("ICU (libicuuc) was not found");
        }
    }
}
