// Stands in for iText 7 (iText.IO.Image, iText.IO.Font, iText.Kernel.Font): image bytes and font choices that are
// handed to PDFsharp (XImage, XFont) when drawn.
namespace iText.IO.Image
{
    /// <summary>The bytes of a PNG, JPEG or BMP image, in a form PDFsharp reads.</summary>
    public class ImageData
    {
        private readonly byte[] _data;

        internal ImageData(byte[] data)
        {
            _data = data;
        }

        internal byte[] GetData() => _data;
    }

    public static class ImageDataFactory
    {
        /// <summary>Takes PNG, JPEG or BMP bytes (the kinds PDFsharp reads); anything else is refused.</summary>
        public static ImageData Create(byte[] bytes)
        {
            if (bytes == null) throw new ArgumentNullException(nameof(bytes));
            bool png = bytes.Length > 8 && bytes[0] == 0x89 && bytes[1] == (byte)'P' && bytes[2] == (byte)'N' && bytes[3] == (byte)'G';
            bool jpeg = bytes.Length > 3 && bytes[0] == 0xFF && bytes[1] == 0xD8;
            bool bmp = bytes.Length > 2 && bytes[0] == (byte)'B' && bytes[1] == (byte)'M';
            if (!png && !jpeg && !bmp) throw new ArgumentException("The image type is not supported: only PNG, JPEG and BMP are read.");
            if (png && !PdfSharpReads(bytes)) return new ImageData(PngPixels.ToRgba8(bytes));
            return new ImageData((byte[])bytes.Clone());
        }

        private static bool PdfSharpReads(byte[] bytes)
        {
            try
            {
                PdfSharp.Drawing.XImage.FromStream(new MemoryStream(bytes)).Dispose();
                return true;
            }
            catch (InvalidOperationException)
            {
                return false;
            }
        }
    }
}

namespace iText.IO.Font
{
    /// <summary>A font by name, e.g. "Helvetica" or "Helvetica-Bold".</summary>
    public class FontProgram
    {
        internal readonly string Name;

        internal FontProgram(string name)
        {
            Name = name;
        }
    }

    public static class FontProgramFactory
    {
        public static FontProgram CreateFont(string fontProgram) =>
            new FontProgram(string.IsNullOrWhiteSpace(fontProgram) ? "Helvetica" : fontProgram);
    }
}

namespace iText.Kernel.Font
{
    /// <summary>A font for text. Every family is drawn with the sans-serif font StandInFonts finds (Helvetica's metrics).</summary>
    public class PdfFont
    {
        internal readonly bool Bold;
        internal readonly bool Italic;

        internal PdfFont(string name)
        {
            Bold = name.Contains("Bold", StringComparison.OrdinalIgnoreCase);
            Italic = name.Contains("Oblique", StringComparison.OrdinalIgnoreCase) || name.Contains("Italic", StringComparison.OrdinalIgnoreCase);
        }
    }

    public static class PdfFontFactory
    {
        public static PdfFont CreateFont(iText.IO.Font.FontProgram fontProgram) => new PdfFont(fontProgram.Name);
    }
}
