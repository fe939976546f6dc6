// Part of the iText 7 stand-in (image input for iText.IO.Image.ImageDataFactory). PDFsharp reads 8-bit RGB(A) PNGs
// but not, for example, 1-bit palette PNGs; this rewrites any PNG as an 8-bit RGB or RGBA PNG that PDFsharp reads.
using System.Buffers.Binary;
using System.IO.Compression;
using System.Text;

namespace iText.IO.Image;

/// <summary>
/// Rebuilds a PNG as a plain 8-bit one in two steps: Decode, then ToRgba8. Decode walks the chunks
/// until IEND, reading the header fields from IHDR, keeping the PLTE and tRNS bodies, and joining
/// every IDAT body. It then inflates the joined data and undoes each scanline's filter against the
/// row above it, once per Adam7 pass when the image is interlaced. Each pixel is expanded into a
/// width*height*4 RGBA buffer: palette indices are looked up, 16-bit samples keep their high byte,
/// lower depths are scaled to 0..255, and tRNS supplies alpha. ToRgba8 drops the alpha channel when
/// every pixel is opaque and writes unfiltered rows. It then emits only the IHDR, IDAT and IEND
/// chunks, with CRC-32 values computed from CrcTable.
/// </summary>
internal static class PngPixels
{
    private static readonly byte[] Signature = { 0x89, (byte)'P', (byte)'N', (byte)'G', 0x0D, 0x0A, 0x1A, 0x0A };
    private static readonly uint[] CrcTable = Enumerable.Range(0, 256).Select(n =>
    {
        uint c = (uint)n;
        for (int k = 0; k < 8; k++) c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1;
        return c;
    }).ToArray();

    /// <summary>The same picture as an 8-bit, non-interlaced RGB PNG (RGBA when any pixel is not opaque).</summary>
    internal static byte[] ToRgba8(byte[] png)
    {
        var (width, height, rgba) = Decode(png);
        bool opaque = true;
        for (int i = 3; i < rgba.Length; i += 4) opaque &= rgba[i] == 255;
        int channels = opaque ? 3 : 4;
        using var raw = new MemoryStream();
        for (int y = 0; y < height; y++)
        {
            raw.WriteByte(0);
            for (int x = 0; x < width; x++) raw.Write(rgba, (y * width + x) * 4, channels);
        }
        using var zipped = new MemoryStream();
        using (var z = new ZLibStream(zipped, CompressionLevel.Optimal, true)) z.Write(raw.ToArray());

        using var output = new MemoryStream();
        output.Write(Signature);
        var header = new byte[13];
        BinaryPrimitives.WriteInt32BigEndian(header, width);
        BinaryPrimitives.WriteInt32BigEndian(header.AsSpan(4), height);
        header[8] = 8;
        header[9] = (byte)(opaque ? 2 : 6);
        WriteChunk(output, "IHDR", header);
        WriteChunk(output, "IDAT", zipped.ToArray());
        WriteChunk(output, "IEND", Array.Empty<byte>());
        return output.ToArray();
    }

    private static (int Width, int Height, byte[] Rgba) Decode(byte[] png)
    {
        if (png.Length < 8 || !png.AsSpan(0, 8).SequenceEqual(Signature)) throw new ArgumentException("Not a PNG image.");
        int width = 0, height = 0, depth = 0, colorType = 0, interlace = 0;
        byte[] palette = Array.Empty<byte>(), transparency = null;
        using var data = new MemoryStream();
        for (int at = 8; at + 8 <= png.Length;)
        {
            int length = BinaryPrimitives.ReadInt32BigEndian(png.AsSpan(at));
            string type = Encoding.ASCII.GetString(png, at + 4, 4);
            var body = png.AsSpan(at + 8, length);
            switch (type)
            {
                case "IHDR":
                    width = BinaryPrimitives.ReadInt32BigEndian(body);
                    height = BinaryPrimitives.ReadInt32BigEndian(body[4..]);
                    depth = body[8];
                    colorType = body[9];
                    interlace = body[12];
                    break;
                case "PLTE": palette = body.ToArray(); break;
                case "tRNS": transparency = body.ToArray(); break;
                case "IDAT": data.Write(body); break;
            }
            if (type == "IEND") break;
            at += 12 + length;
        }
        int channels = colorType switch { 0 => 1, 2 => 3, 3 => 1, 4 => 2, 6 => 4, _ => throw new ArgumentException("Bad PNG colour type.") };
        data.Position = 0;
        using var inflated = new MemoryStream();
        using (var z = new ZLibStream(data, CompressionMode.Decompress)) z.CopyTo(inflated);
        byte[] filtered = inflated.ToArray();

        var rgba = new byte[width * height * 4];
        int offset = 0;
        // Adam7 passes (x0, y0, dx, dy); a non-interlaced image is one pass over every pixel.
        var passes = interlace == 1
            ? new[] { (0, 0, 8, 8), (4, 0, 8, 8), (0, 4, 4, 8), (2, 0, 4, 4), (0, 2, 2, 4), (1, 0, 2, 2), (0, 1, 1, 2) }
            : new[] { (0, 0, 1, 1) };
        foreach (var (x0, y0, dx, dy) in passes)
        {
            int w = (width - x0 + dx - 1) / dx, h = (height - y0 + dy - 1) / dy;
            if (w <= 0 || h <= 0) continue;
            int stride = (w * channels * depth + 7) / 8, bpp = Math.Max(1, channels * depth / 8);
            var previous = new byte[stride];
            for (int row = 0; row < h; row++)
            {
                byte filter = filtered[offset];
                var line = filtered.AsSpan(offset + 1, stride).ToArray();
                offset += stride + 1;
                Unfilter(filter, line, previous, bpp);
                for (int col = 0; col < w; col++)
                    Pixel(line, col, channels, depth, colorType, palette, transparency, rgba, ((y0 + row * dy) * width + x0 + col * dx) * 4);
                previous = line;
            }
        }
        return (width, height, rgba);
    }

    private static void Unfilter(byte filter, byte[] line, byte[] previous, int bpp)
    {
        for (int i = 0; i < line.Length; i++)
        {
            int a = i >= bpp ? line[i - bpp] : 0, b = previous[i], c = i >= bpp ? previous[i - bpp] : 0;
            int add = filter switch
            {
                1 => a,
                2 => b,
                3 => (a + b) / 2,
                4 => Paeth(a, b, c),
                _ => 0,
            };
            line[i] = (byte)(line[i] + add);
        }
    }

    private static int Paeth(int a, int b, int c)
    {
        int p = a + b - c, pa = Math.Abs(p - a), pb = Math.Abs(p - b), pc = Math.Abs(p - c);
        return pa <= pb && pa <= pc ? a : pb <= pc ? b : c;
    }

    private static void Pixel(byte[] line, int col, int channels, int depth, int colorType, byte[] palette, byte[] trns, byte[] rgba, int at)
    {
        int max = (1 << Math.Min(depth, 8)) - 1;
        int Sample(int channel, out int raw)
        {
            if (depth == 16)
            {
                int i = (col * channels + channel) * 2;
                raw = (line[i] << 8) | line[i + 1];
                return line[i];
            }
            int bit = (col * channels + channel) * depth;
            raw = (line[bit / 8] >> (8 - depth - bit % 8)) & max;
            return depth == 8 ? raw : raw * 255 / max;
        }
        bool Matches(int raw, int index) => trns != null && trns.Length >= index * 2 + 2 && ((trns[index * 2] << 8) | trns[index * 2 + 1]) == raw;

        switch (colorType)
        {
            case 3:
                Sample(0, out int index);
                rgba[at] = palette.Length > index * 3 + 2 ? palette[index * 3] : (byte)0;
                rgba[at + 1] = palette.Length > index * 3 + 2 ? palette[index * 3 + 1] : (byte)0;
                rgba[at + 2] = palette.Length > index * 3 + 2 ? palette[index * 3 + 2] : (byte)0;
                rgba[at + 3] = trns != null && index < trns.Length ? trns[index] : (byte)255;
                break;
            case 0:
            case 4:
                byte gray = (byte)Sample(0, out int rawGray);
                rgba[at] = rgba[at + 1] = rgba[at + 2] = gray;
                rgba[at + 3] = colorType == 4 ? (byte)Sample(1, out _) : Matches(rawGray, 0) ? (byte)0 : (byte)255;
                break;
            default:
                rgba[at] = (byte)Sample(0, out int r);
                rgba[at + 1] = (byte)Sample(1, out int g);
                rgba[at + 2] = (byte)Sample(2, out int b);
                rgba[at + 3] = colorType == 6 ? (byte)Sample(3, out _) : Matches(r, 0) && Matches(g, 1) && Matches(b, 2) ? (byte)0 : (byte)255;
                break;
        }
    }

    private static void WriteChunk(Stream output, string type, byte[] body)
    {
        var buffer = new byte[4];
        BinaryPrimitives.WriteInt32BigEndian(buffer, body.Length);
        output.Write(buffer);
        byte[] typed = Encoding.ASCII.GetBytes(type).Concat(body).ToArray();
        output.Write(typed);
        uint crc = 0xFFFFFFFF;
        foreach (byte x in typed) crc = CrcTable[(crc ^ x) & 0xFF] ^ (crc >> 8);
        BinaryPrimitives.WriteUInt32BigEndian(buffer, crc ^ 0xFFFFFFFF);
        output.Write(buffer);
    }
}
