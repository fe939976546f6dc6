// Stands in for iText 7 (iText.Kernel.Geom: Rectangle, PageSize, Point). Plain geometry in PDF points;
// the documents that use it hand the work to PDFsharp.
namespace iText.Kernel.Geom;

/// <summary>A box in PDF user space: lower-left corner, width and height.</summary>
public class Rectangle
{
    protected float x, y, width, height;

    internal Rectangle(float x, float y, float width, float height)
    {
        this.x = x;
        this.y = y;
        this.width = width;
        this.height = height;
    }

    internal float GetX() => x;
    internal float GetY() => y;
    public float GetWidth() => width;
    public float GetHeight() => height;
    public float GetLeft() => x;
    public float GetBottom() => y;
    public float GetRight() => x + width;
    public float GetTop() => y + height;

    internal PdfSharp.Pdf.PdfRectangle ToSharp() =>
        new PdfSharp.Pdf.PdfRectangle(new PdfSharp.Drawing.XPoint(x, y), new PdfSharp.Drawing.XPoint(x + width, y + height));

    internal static Rectangle FromSharp(PdfSharp.Pdf.PdfRectangle r) =>
        new Rectangle((float)r.X1, (float)r.Y1, (float)r.Width, (float)r.Height);
}

/// <summary>A paper size.</summary>
public class PageSize : Rectangle
{
    public static readonly PageSize LETTER = new PageSize(612, 792);
    internal static readonly PageSize A4 = new PageSize(595, 842);

    public PageSize(float width, float height) : base(0, 0, width, height)
    {
    }

    internal PageSize(Rectangle box) : base(box.GetX(), box.GetY(), box.GetWidth(), box.GetHeight())
    {
    }

    /// <summary>The same size turned sideways (width and height swapped).</summary>
    public PageSize Rotate() => new PageSize(height, width);
}

/// <summary>A point in PDF user space.</summary>
public class Point
{
    private readonly double _x, _y;

    public Point(double x, double y)
    {
        _x = x;
        _y = y;
    }

    public double GetX() => _x;
    public double GetY() => _y;
}
