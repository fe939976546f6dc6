// Stands in for iText 7 layout (iText.Layout: Document, Canvas; iText.Layout.Element: Paragraph, Table, Cell,
// Image; iText.Layout.Properties). A small flow layout of its own: paragraphs wrap at word breaks, table rows and
// images move to the next page when they do not fit. Drawing is handed to PDFsharp's XGraphics.
using iText.IO.Font;
using iText.Kernel.Font;
using iText.Kernel.Geom;
using iText.Kernel.Pdf;
using iText.Layout.Element;
using iText.Layout.Properties;
using PdfSharp.Drawing;

namespace iText.Layout.Properties
{
    public enum TextAlignment
    {
        LEFT,
        CENTER,
        RIGHT,
        JUSTIFIED,
        JUSTIFIED_ALL,
    }

    public enum HorizontalAlignment
    {
        LEFT,
        CENTER,
        RIGHT,
    }

    public enum VerticalAlignment
    {
        TOP,
        MIDDLE,
        BOTTOM,
    }
}

namespace iText.Layout.Element
{
    public interface IElement
    {
    }

    public interface IBlockElement : IElement
    {
    }

    /// <summary>A block of text; line breaks in the text start new lines.</summary>
    public class Paragraph : IBlockElement
    {
        internal readonly string Text;
        internal PdfFont Font;
        internal float FontSize = 12;
        internal bool Bold;
        internal TextAlignment? Alignment;
        internal float? FixedLeading;

        public Paragraph(string text)
        {
            Text = text ?? string.Empty;
        }

        public Paragraph SetFont(PdfFont font)
        {
            Font = font;
            return this;
        }

        public Paragraph SetFontSize(float fontSize)
        {
            FontSize = fontSize;
            return this;
        }

        public Paragraph SetBold()
        {
            Bold = true;
            return this;
        }

        public Paragraph SetTextAlignment(TextAlignment? alignment)
        {
            Alignment = alignment;
            return this;
        }

        /// <summary>The distance between baselines, in points.</summary>
        public Paragraph SetFixedLeading(float leading)
        {
            FixedLeading = leading;
            return this;
        }

        internal XFont XFont() => TextEngine.Font(Font, Bold, FontSize);

        internal double Leading() => FixedLeading ?? FontSize * 1.2;
    }

    /// <summary>A table cell holding paragraphs.</summary>
    public class Cell
    {
        internal readonly List<IBlockElement> Content = new();

        public Cell Add(IBlockElement element)
        {
            Content.Add(element);
            return this;
        }
    }

    /// <summary>A table with fixed column widths in points; cells fill it row by row.</summary>
    public class Table : IBlockElement
    {
        internal readonly float[] Widths;
        internal readonly List<Cell> Cells = new();

        public Table(float[] pointColumnWidths)
        {
            if (pointColumnWidths == null || pointColumnWidths.Length == 0) throw new ArgumentException("A table needs at least one column.");
            Widths = (float[])pointColumnWidths.Clone();
        }

        public Table AddCell(Cell cell)
        {
            Cells.Add(cell);
            return this;
        }
    }

    /// <summary>A picture placed in the flow; with a width only, the height keeps the image's proportions.</summary>
    public class Image : IElement
    {
        internal readonly iText.IO.Image.ImageData Data;
        internal iText.Kernel.Colors.Color Background;
        internal float? Width;
        internal HorizontalAlignment? Alignment;

        public Image(iText.IO.Image.ImageData img)
        {
            Data = img ?? throw new ArgumentNullException(nameof(img));
        }

        public Image SetBackgroundColor(iText.Kernel.Colors.Color backgroundColor)
        {
            Background = backgroundColor;
            return this;
        }

        public Image SetWidth(float width)
        {
            Width = width;
            return this;
        }

        public Image SetHorizontalAlignment(HorizontalAlignment? horizontalAlignment)
        {
            Alignment = horizontalAlignment;
            return this;
        }
    }
}

namespace iText.Layout
{
    /// <summary>Measuring and drawing text with the stand-in's font.</summary>
    internal static class TextEngine
    {
        private static readonly object Gate = new();
        private static XGraphics _measure;

        internal static XFont Font(PdfFont font, bool bold, float size)
        {
            StandInFonts.Ensure();
            var style = XFontStyleEx.Regular;
            if (bold || (font?.Bold ?? false)) style |= XFontStyleEx.Bold;
            if (font?.Italic ?? false) style |= XFontStyleEx.Italic;
            // Every PdfFont draws as Helvetica in this stub, which takes only its bold and italic
            // flags, unlike iText, which draws with the font the PdfFont holds.
            return new XFont("Helvetica", size, style);
        }

        internal static double Width(XFont font, string text)
        {
            if (text.Length == 0) return 0;
            lock (Gate)
            {
                _measure ??= XGraphics.CreateMeasureContext(new XSize(10000, 10000), XGraphicsUnit.Point, XPageDirection.Downwards);
                return _measure.MeasureString(text, font).Width;
            }
        }

        internal static double Ascent(XFont font) => font.Size * font.Metrics.Ascent / font.Metrics.UnitsPerEm;

        internal static double Descent(XFont font) => font.Size * Math.Abs(font.Metrics.Descent) / font.Metrics.UnitsPerEm;

        /// <summary>The text's lines: hard breaks kept, then words wrapped to width (a word longer than the width stands alone).</summary>
        internal static List<string> Lines(string text, XFont font, double width)
        {
            var lines = new List<string>();
            foreach (string hard in text.Replace("\r\n", "\n").Replace('\r', '\n').Split('\n'))
            {
                string line = string.Empty;
                foreach (string word in hard.Split(' '))
                {
                    string candidate = line.Length == 0 ? word : line + " " + word;
                    // A word wider than the line is kept whole on a line of its own and runs past
                    // the edge, unlike iText, which breaks such a word across lines.
                    if (line.Length > 0 && Width(font, candidate) > width)
                    {
                        lines.Add(line);
                        line = word;
                    }
                    else
                    {
                        line = candidate;
                    }
                }
                lines.Add(line);
            }
            return lines;
        }

        /// <summary>x of a line's start for an alignment within [left, left + width].</summary>
        internal static double Start(TextAlignment? alignment, double left, double width, double lineWidth) => alignment switch
        {
            TextAlignment.CENTER => left + (width - lineWidth) / 2,
            TextAlignment.RIGHT => left + width - lineWidth,
            _ => left,
        };

        /// <summary>Draws text with its baseline at PDF user-space (x, y). XGraphics measures y down from the media box height.</summary>
        internal static void Draw(XGraphics gfx, PdfPage page, string text, XFont font, XBrush brush, double x, double y)
        {
            if (text.Length == 0) return;
            gfx.DrawString(text, font, brush, x, page.Page.Height.Point - y, XStringFormats.Default);
        }
    }

    /// <summary>
    /// Lays elements out top to bottom inside 36 pt margins, starting on page 1 if the document has pages and
    /// adding pages of the document's default size as needed.
    /// </summary>
    public class Document : IDisposable
    {
        private const float Margin = 36;
        private const double CellPadding = 2;
        private readonly PdfDocument _pdfDocument;
        private PdfPage _page;
        private XGraphics _gfx;
        private int _pageNumber;
        private double _y, _top, _left, _right, _bottom;
        private bool _closed;

        public Document(PdfDocument pdfDoc)
        {
            _pdfDocument = pdfDoc ?? throw new ArgumentNullException(nameof(pdfDoc));
            _pdfDocument.Closing += EndPage;
        }

        public float GetLeftMargin() => Margin;
        public float GetRightMargin() => Margin;
        public float GetTopMargin() => Margin;
        public float GetBottomMargin() => Margin;

        public Document Add(IBlockElement element)
        {
            switch (element)
            {
                case Paragraph paragraph:
                    AddParagraph(paragraph);
                    break;
                case Table table:
                    AddTable(table);
                    break;
                // Any other block element, such as a Div or a List, throws here, where iText would
                // lay it out.
                default:
                    throw new NotSupportedException($"{element?.GetType().Name} cannot be laid out.");
            }
            return this;
        }

        public Document Add(Image image)
        {
            Begin();
            var picture = XImage.FromStream(new MemoryStream(image.Data.GetData()));
            double width = image.Width ?? picture.PointWidth;
            double height = width * picture.PixelHeight / picture.PixelWidth;
            if (!Fits(height)) NextPage();
            double x = image.Alignment switch
            {
                HorizontalAlignment.CENTER => _left + (_right - _left - width) / 2,
                HorizontalAlignment.RIGHT => _right - width,
                _ => _left,
            };
            double top = _page.Page.Height.Point - _y;
            if (image.Background != null) _gfx.DrawRectangle(new XSolidBrush(image.Background.ToXColor(1)), x, top, width, height);
            _gfx.DrawImage(picture, x, top, width, height);
            _y -= height;
            return this;
        }

        /// <summary>Finishes the layout and closes the PdfDocument (which writes it).</summary>
        public void Close()
        {
            if (_closed) return;
            _closed = true;
            EndPage();
            _pdfDocument.Close();
        }

        public void Dispose() => Close();

        private void AddParagraph(Paragraph paragraph)
        {
            Begin();
            var font = paragraph.XFont();
            double leading = paragraph.Leading();
            double descent = TextEngine.Descent(font);
            foreach (string line in TextEngine.Lines(paragraph.Text, font, _right - _left))
            {
                if (!Fits(leading)) NextPage();
                // JUSTIFIED and JUSTIFIED_ALL lines start at the left edge, as LEFT lines do,
                // whereas iText spreads their words across the width.
                double x = TextEngine.Start(paragraph.Alignment, _left, _right - _left, TextEngine.Width(font, line));
                TextEngine.Draw(_gfx, _page, line, font, XBrushes.Black, x, _y - leading + descent);
                _y -= leading;
            }
        }

        private void AddTable(Table table)
        {
            Begin();
            double total = table.Widths.Sum();
            double scale = Math.Min(1, (_right - _left) / total);
            var widths = table.Widths.Select(w => w * scale).ToArray();
            var pen = new XPen(XColors.Black, 0.5);
            for (int first = 0; first < table.Cells.Count; first += widths.Length)
            {
                var row = table.Cells.Skip(first).Take(widths.Length).ToList();
                var laidOut = row.Select((cell, i) => LayOutCell(cell, widths[i] - 2 * CellPadding)).ToList();
                double height = laidOut.Max(lines => lines.Sum(l => l.Leading)) + 2 * CellPadding;
                if (!Fits(height)) NextPage();
                double x = _left;
                for (int i = 0; i < row.Count; i++)
                {
                    _gfx.DrawRectangle(pen, x, _page.Page.Height.Point - _y, widths[i], height);
                    double lineTop = _y - CellPadding;
                    foreach (var line in laidOut[i])
                    {
                        double start = TextEngine.Start(line.Alignment, x + CellPadding, widths[i] - 2 * CellPadding, TextEngine.Width(line.Font, line.Text));
                        TextEngine.Draw(_gfx, _page, line.Text, line.Font, XBrushes.Black, start, lineTop - line.Leading + TextEngine.Descent(line.Font));
                        lineTop -= line.Leading;
                    }
                    x += widths[i];
                }
                _y -= height;
            }
        }

        private static List<(string Text, XFont Font, double Leading, TextAlignment? Alignment)> LayOutCell(Cell cell, double width)
        {
            var lines = new List<(string, XFont, double, TextAlignment?)>();
            // Only a cell's Paragraph content is laid out, and any other element in it is dropped
            // without notice, unlike iText, which lays out nested elements too.
            foreach (var paragraph in cell.Content.OfType<Paragraph>())
            {
                var font = paragraph.XFont();
                foreach (string line in TextEngine.Lines(paragraph.Text, font, width))
                    lines.Add((line, font, paragraph.Leading(), paragraph.Alignment));
            }
            return lines;
        }

        /// <summary>Whether height more fits on the page; at the top of a page anything fits, so nothing loops.</summary>
        private bool Fits(double height) => _y - height >= _bottom || _y >= _top;

        private void Begin()
        {
            if (_closed) throw new InvalidOperationException("The document is closed.");
            if (_page == null) NextPage();
        }

        private void NextPage()
        {
            EndPage();
            _pageNumber++;
            _page = _pageNumber <= _pdfDocument.GetNumberOfPages() ? _pdfDocument.GetPage(_pageNumber) : _pdfDocument.AddNewPage();
            Rectangle box = _page.GetPageSize();
            _top = _y = box.GetTop() - Margin;
            _left = box.GetLeft() + Margin;
            _right = box.GetRight() - Margin;
            _bottom = box.GetBottom() + Margin;
            _gfx = XGraphics.FromPdfPage(_page.Page, XGraphicsPdfPageOptions.Append);
        }

        private void EndPage()
        {
            _gfx?.Dispose();
            _gfx = null;
        }
    }

    /// <summary>Draws text at given points of one page, on its own or through a PdfCanvas (whose fill colour and opacity it takes).</summary>
    public class Canvas
    {
        private readonly PdfPage _page;
        private readonly Kernel.Pdf.Canvas.PdfCanvas _pdfCanvas;

        /// <summary>
        /// rootArea is ignored in both constructors, whereas iText lays the canvas content out
        /// within that area.
        /// </summary>
        public Canvas(PdfPage page, Rectangle rootArea)
        {
            _page = page ?? throw new ArgumentNullException(nameof(page));
        }

        public Canvas(Kernel.Pdf.Canvas.PdfCanvas pdfCanvas, Rectangle rootArea)
        {
            _pdfCanvas = pdfCanvas ?? throw new ArgumentNullException(nameof(pdfCanvas));
            // A PdfCanvas over a form XObject is refused here, whereas iText can show text on one
            // through a Canvas.
            _page = pdfCanvas.Page ?? throw new NotSupportedException("Text can only be shown through a PdfCanvas made for a page.");
        }

        /// <summary>Text in Helvetica 12 with its bottom at y.</summary>
        public Canvas ShowTextAligned(string text, float x, float y, TextAlignment? textAlign) =>
            ShowTextAligned(new Paragraph(text), x, y, 0, textAlign, VerticalAlignment.BOTTOM, 0);

        /// <summary>
        /// The paragraph's lines anchored at (x, y): horizontally by textAlign (left edge, centre or right edge at x),
        /// vertically by vertAlign (top, middle or bottom of the text at y), turned by radAngle about the anchor.
        /// </summary>
        public Canvas ShowTextAligned(Paragraph p, float x, float y, int pageNumber, TextAlignment? textAlign, VerticalAlignment? vertAlign, float radAngle)
        {
            var font = p.XFont();
            var lines = TextEngine.Lines(p.Text, font, double.MaxValue);
            double leading = p.Leading();
            double ascent = TextEngine.Ascent(font), descent = TextEngine.Descent(font);
            double height = (lines.Count - 1) * leading + ascent + descent;
            double baseline = vertAlign switch
            {
                VerticalAlignment.TOP => y - ascent,
                VerticalAlignment.MIDDLE => y + height / 2 - ascent,
                _ => y + descent + (lines.Count - 1) * leading,
            };
            var color = _pdfCanvas?.FillColor ?? iText.Kernel.Colors.ColorConstants.BLACK;
            var brush = new XSolidBrush(color.ToXColor(_pdfCanvas?.FillOpacity ?? 1));
            using var gfx = XGraphics.FromPdfPage(_page.Page, XGraphicsPdfPageOptions.Append);
            if (radAngle != 0) gfx.RotateAtTransform(-radAngle * 180 / Math.PI, new XPoint(x, _page.Page.Height.Point - y));
            foreach (string line in lines)
            {
                double width = TextEngine.Width(font, line);
                double start = textAlign switch
                {
                    TextAlignment.CENTER => x - width / 2,
                    TextAlignment.RIGHT => x - width,
                    _ => x,
                };
                TextEngine.Draw(gfx, _page, line, font, brush, start, baseline);
                baseline -= leading;
            }
            return this;
        }

        /// <summary>
        /// The body is empty because each ShowTextAligned call draws at once, whereas iText's close
        /// finishes and flushes the pending layout.
        /// </summary>
        public void Close()
        {
        }
    }
}
