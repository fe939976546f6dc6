// Stands in for iText 7 (iText.Kernel.Pdf.Canvas.PdfCanvas, iText.Kernel.Pdf.Xobject, iText.Kernel.Pdf.Extgstate,
// iText.Kernel.Colors). PdfCanvas writes PDF operators into a PDFsharp content stream and enters what they name
// in the PDFsharp resource dictionary.
using System.Globalization;
using System.Text;
using iText.Kernel.Colors;
using iText.Kernel.Pdf.Extgstate;
using iText.Kernel.Pdf.Xobject;
using PdfSharp.Drawing;
using PdfImage = PdfSharp.Pdf.Advanced.PdfImage;
using Sharp = PdfSharp.Pdf;

namespace iText.Kernel.Pdf.Canvas
{
    /// <summary>Draws on one content stream.</summary>
    public class PdfCanvas
    {
        private readonly Sharp.PdfDictionary _content;
        private readonly PdfResources _resources;
        private readonly Sharp.PdfDocument _document;
        private readonly StringBuilder _operators = new();

        /// <summary>The page drawn on, when the canvas was made for a page.</summary>
        internal readonly PdfPage Page;

        /// <summary>The fill colour and opacity set so far, for text drawn through a layout Canvas.</summary>
        internal Color FillColor = ColorConstants.BLACK;
        internal float FillOpacity = 1;

        /// <summary>A canvas on a new content stream after the page's own content.</summary>
        public PdfCanvas(PdfPage page)
        {
            Page = page;
            _content = page.NewContentStreamAfter().Dict;
            _resources = page.GetResources();
            _document = page.Page.Owner;
        }

        public PdfCanvas(PdfStream contentStream, PdfResources resources, PdfDocument document)
        {
            _content = contentStream.Dict;
            _resources = resources;
            _document = document.Doc;
        }

        /// <summary>Paints xObject under the matrix [a b c d e f], keeping the graphics state around it.</summary>
        public PdfCanvas AddXObjectWithTransformationMatrix(PdfXObject xObject, float a, float b, float c, float d, float e, float f)
        {
            string name = _resources.Add("/XObject", xObject is PdfFormXObject ? "Fm" : "Im", xObject.InDocument(_document));
            return Write($"q {N(a)} {N(b)} {N(c)} {N(d)} {N(e)} {N(f)} cm {name} Do Q");
        }

        public PdfCanvas SetFillColor(Color color)
        {
            FillColor = color;
            float[] v = color.GetColorValue();
            return Write(v.Length == 1 ? $"{N(v[0])} g" : $"{N(v[0])} {N(v[1])} {N(v[2])} rg");
        }

        public PdfCanvas SetExtGState(PdfExtGState extGState)
        {
            var state = new Sharp.PdfDictionary(_document);
            state.Elements["/Type"] = new Sharp.PdfName("/ExtGState");
            if (extGState.FillOpacity.HasValue)
            {
                state.Elements["/ca"] = new Sharp.PdfReal(extGState.FillOpacity.Value);
                FillOpacity = extGState.FillOpacity.Value;
            }
            _document.Internals.AddObject(state);
            return Write($"{_resources.Add("/ExtGState", "Gs", state)} gs");
        }

        public PdfCanvas SaveState() => Write("q");

        public PdfCanvas RestoreState() => Write("Q");

        private PdfCanvas Write(string operators)
        {
            _operators.Append(operators).Append('\n');
            byte[] bytes = Encoding.ASCII.GetBytes(_operators.ToString());
            if (_content.Stream == null) _content.CreateStream(bytes);
            else _content.Stream.Value = bytes;
            return this;
        }

        private static string N(float value) => value.ToString("0.#####", CultureInfo.InvariantCulture);
    }
}

namespace iText.Kernel.Pdf.Xobject
{
    /// <summary>Something a canvas paints with the Do operator.</summary>
    public abstract class PdfXObject
    {
        public abstract PdfObject GetPdfObject();

        /// <summary>The object as an object of document.</summary>
        internal abstract Sharp.PdfObject InDocument(Sharp.PdfDocument document);
    }

    /// <summary>A form XObject: content and resources drawn as one unit.</summary>
    public class PdfFormXObject : PdfXObject
    {
        private readonly Sharp.PdfDictionary _form;

        internal PdfFormXObject(Sharp.PdfDictionary form)
        {
            _form = form;
        }

        public override PdfObject GetPdfObject() => new PdfStream(_form);

        internal override Sharp.PdfObject InDocument(Sharp.PdfDocument document) =>
            _form.Owner == document ? _form : throw new InvalidOperationException("The form XObject belongs to another document.");
    }

    /// <summary>An image XObject made from image bytes; it joins a document when it is first used there.</summary>
    public class PdfImageXObject : PdfXObject
    {
        private readonly iText.IO.Image.ImageData _image;

        public PdfImageXObject(iText.IO.Image.ImageData image)
        {
            _image = image ?? throw new ArgumentNullException(nameof(image));
        }

        public override PdfObject GetPdfObject() => new PdfStream(_image);

        internal override Sharp.PdfObject InDocument(Sharp.PdfDocument document)
        {
            var image = new PdfImage(document, XImage.FromStream(new MemoryStream(_image.GetData())));
            document.Internals.AddObject(image);
            return image;
        }
    }
}

namespace iText.Kernel.Pdf.Extgstate
{
    /// <summary>A graphics state parameter dictionary; only the fill opacity is used here.</summary>
    public class PdfExtGState
    {
        internal float? FillOpacity;

        public PdfExtGState SetFillOpacity(float fillingAlpha)
        {
            FillOpacity = fillingAlpha;
            return this;
        }
    }
}

namespace iText.Kernel.Colors
{
    /// <summary>A colour by its component values (0..1).</summary>
    public class Color
    {
        private readonly float[] _values;

        protected Color(float[] values)
        {
            _values = values;
        }

        internal float[] GetColorValue() => (float[])_values.Clone();

        internal XColor ToXColor(float opacity)
        {
            int C(float v) => (int)Math.Round(Math.Clamp(v, 0, 1) * 255);
            int alpha = C(opacity);
            return _values.Length == 1
                ? XColor.FromArgb(alpha, C(_values[0]), C(_values[0]), C(_values[0]))
                : XColor.FromArgb(alpha, C(_values[0]), C(_values[1]), C(_values[2]));
        }
    }

    /// <summary>An RGB colour.</summary>
    public class DeviceRgb : Color
    {
        internal DeviceRgb(int r, int g, int b) : base(new[] { r / 255f, g / 255f, b / 255f })
        {
        }
    }

    public static class ColorConstants
    {
        public static readonly Color BLACK = new DeviceRgb(0, 0, 0);
        public static readonly Color WHITE = new DeviceRgb(255, 255, 255);
    }
}
