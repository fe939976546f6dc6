// Part of the iText 7 stand-in: PDFsharp needs a font resolver off Windows. This one serves a sans-serif TrueType
// font from the machine: Liberation Sans (Debian package fonts-liberation, metric-compatible with Helvetica), else
// DejaVu Sans (fonts-dejavu-core), else Arial from the Windows font folder.
using PdfSharp.Fonts;

namespace iText.IO.Font;

internal sealed class StandInFonts : IFontResolver
{
    private static readonly string[][] Faces =
    {
        // regular, bold, italic, bold italic
        new[] { "LiberationSans-Regular.ttf", "LiberationSans-Bold.ttf", "LiberationSans-Italic.ttf", "LiberationSans-BoldItalic.ttf" },
        new[] { "DejaVuSans.ttf", "DejaVuSans-Bold.ttf", "DejaVuSans-Oblique.ttf", "DejaVuSans-BoldOblique.ttf" },
        new[] { "arial.ttf", "arialbd.ttf", "ariali.ttf", "arialbi.ttf" },
    };

    private static readonly object Gate = new();
    private static string[] _files;

    /// <summary>Installs this resolver unless the application has set one.</summary>
    internal static void Ensure()
    {
        lock (Gate)
        {
            if (GlobalFontSettings.FontResolver == null) GlobalFontSettings.FontResolver = new StandInFonts();
        }
    }

    public FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic) =>
        new FontResolverInfo("standin-sans-" + ((isBold ? 1 : 0) + (isItalic ? 2 : 0)));

    public byte[] GetFont(string faceName)
    {
        int style = int.Parse(faceName.Substring(faceName.LastIndexOf('-') + 1));
        string[] files = Files();
        return File.ReadAllBytes(files[style] ?? files[0]);
    }

    private static string[] Files()
    {
        lock (Gate)
        {
            if (_files != null) return _files;
            var dirs = new[] { "/usr/share/fonts", "/usr/local/share/fonts", Environment.GetFolderPath(Environment.SpecialFolder.Fonts) }
                .Where(d => !string.IsNullOrEmpty(d) && Directory.Exists(d)).ToList();
            var found = dirs.SelectMany(d => Directory.EnumerateFiles(d, "*.ttf", SearchOption.AllDirectories))
                .GroupBy(p => Path.GetFileName(p), StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => g.First(), StringComparer.OrdinalIgnoreCase);
            foreach (var set in Faces)
            {
                if (!found.ContainsKey(set[0])) continue;
                _files = set.Select(f => found.TryGetValue(f, out var path) ? path : null).ToArray();
                return _files;
            }
            throw new InvalidOperationException(
                "No sans-serif TrueType font found under /usr/share/fonts: install the Debian package fonts-liberation (or fonts-dejavu-core).");
        }
    }
}
