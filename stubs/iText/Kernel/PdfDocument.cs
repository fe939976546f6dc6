// Stands in for iText 7 (iText.Kernel.Pdf.PdfDocument / PdfPage and iText.Kernel.Events). A PdfDocument is a
// PDFsharp document: new for a writer, opened for import from a reader, opened for change from a reader and a
// writer. Close saves it through the writer.
using iText.Kernel.Events;
using iText.Kernel.Exceptions;
using iText.Kernel.Geom;
using iText.Kernel.Pdf.Xobject;
using PdfSharp.Pdf.IO;
using Sharp = PdfSharp.Pdf;

namespace iText.Kernel.Pdf;

/// <summary>A PDF being read, written or changed.</summary>
public class PdfDocument : IDisposable
{
    internal readonly Sharp.PdfDocument Doc;
    private readonly PdfReader _reader;
    private readonly PdfWriter _writer;
    private readonly Dictionary<Sharp.PdfPage, PdfPage> _pages = new(ReferenceEqualityComparer.Instance);
    private readonly List<(string Type, IEventHandler Handler)> _handlers = new();
    private PageSize _defaultPageSize = PageSize.A4;
    private bool _closeWriter = true;
    private bool _closed;

    /// <summary>Run just before the document is saved (layout documents finish their pages here).</summary>
    internal event Action Closing;

    /// <summary>A new, empty document written to writer on Close.</summary>
    public PdfDocument(PdfWriter writer)
    {
        _writer = writer ?? throw new ArgumentNullException(nameof(writer));
        Doc = new Sharp.PdfDocument();
    }

    /// <summary>An existing document, for reading and copying pages from.</summary>
    public PdfDocument(PdfReader reader)
    {
        _reader = reader ?? throw new ArgumentNullException(nameof(reader));
        Doc = Sharp.IO.PdfReader.Open(new MemoryStream(reader.Bytes, false), PdfDocumentOpenMode.Import);
    }

    /// <summary>An existing document, changed in place and written whole to writer on Close.</summary>
    public PdfDocument(PdfReader reader, PdfWriter writer)
    {
        _reader = reader ?? throw new ArgumentNullException(nameof(reader));
        _writer = writer ?? throw new ArgumentNullException(nameof(writer));
        Doc = Sharp.IO.PdfReader.Open(new MemoryStream(reader.Bytes, false), PdfDocumentOpenMode.Modify);
    }

    public int GetNumberOfPages() => Doc.PageCount;

    /// <summary>The page by its 1-based number.</summary>
    public PdfPage GetPage(int pageNum)
    {
        if (pageNum < 1 || pageNum > Doc.PageCount)
            throw new ArgumentOutOfRangeException(nameof(pageNum), $"Page {pageNum} is out of range 1..{Doc.PageCount}.");
        return Wrap(Doc.Pages[pageNum - 1]);
    }

    internal PdfPage Wrap(Sharp.PdfPage page)
    {
        if (!_pages.TryGetValue(page, out var wrapper))
        {
            wrapper = new PdfPage(this, page);
            _pages[page] = wrapper;
        }
        return wrapper;
    }

    public PdfPage AddNewPage() => AddNewPage(_defaultPageSize);

    public PdfPage AddNewPage(PageSize pageSize)
    {
        var page = Doc.AddPage();
        page.MediaBox = pageSize.ToSharp();
        return Started(page);
    }

    /// <summary>Tells the START_PAGE handlers about a page just added.</summary>
    private PdfPage Started(Sharp.PdfPage page)
    {
        var wrapper = Wrap(page);
        foreach (var (type, handler) in _handlers.ToList())
        {
            if (type == PdfDocumentEvent.START_PAGE)
                handler.HandleEvent(new PdfDocumentEvent(PdfDocumentEvent.START_PAGE, this, wrapper));
        }
        return wrapper;
    }

    public void RemovePage(int pageNum)
    {
        var page = GetPage(pageNum).Page;
        Doc.Pages.Remove(page);
        _pages.Remove(page);
    }

    /// <summary>Copies pages pageFrom..pageTo (1-based, inclusive) to the end of toDocument.</summary>
    public IList<PdfPage> CopyPagesTo(int pageFrom, int pageTo, PdfDocument toDocument)
    {
        var copies = new List<PdfPage>();
        for (int n = pageFrom; n <= pageTo; n++)
        {
            var imported = toDocument.Doc.AddPage(ImportablePage(n));
            copies.Add(toDocument.Started(imported));
        }
        return copies;
    }

    /// <summary>
    /// PDFsharp copies pages only out of a document opened for import, which is what a PdfDocument made from a
    /// PdfReader alone is. (PDFsharp can save a document only once, so one being written cannot be reopened.) As
    /// iText does, it refuses a PDF restricted by an owner password unless the reader's unethical reading is on.
    /// </summary>
    internal Sharp.PdfPage ImportablePage(int pageNum)
    {
        if (_writer != null)
            throw new NotSupportedException("Pages can only be copied out of a PdfDocument opened from a PdfReader alone.");
        if (!_reader.IsOpenedWithFullPermission())
            throw new BadPasswordException("PdfReader is not opened with owner password");
        return Doc.Pages[pageNum - 1];
    }

    public void SetDefaultPageSize(PageSize pageSize) => _defaultPageSize = pageSize;

    public PageSize GetDefaultPageSize() => _defaultPageSize;

    /// <summary>Whether Close also closes the writer (the default).</summary>
    public void SetCloseWriter(bool closeWriter) => _closeWriter = closeWriter;

    public PdfWriter GetWriter() => _writer;

    /// <summary>The object with this object number, or Nothing.</summary>
    public PdfObject GetPdfObject(int objNum)
    {
        foreach (var obj in Doc.Internals.GetAllObjects())
        {
            if (obj.Reference != null && obj.Reference.ObjectNumber == objNum) return PdfObject.Wrap(obj.Reference);
        }
        return null;
    }

    public void AddEventHandler(string type, IEventHandler handler) => _handlers.Add((type, handler));

    /// <summary>Writes the document to its writer (if it has one) and closes it. A second call does nothing.</summary>
    public void Close() => Close(true);

    /// <summary>
    /// Closes as Close does, except that a document left with no pages (a Using block left by an exception before
    /// anything was added) is not written, so the exception that left the block is the one the caller sees.
    /// </summary>
    public void Dispose()
    {
        if (!_closed) Close(Doc.PageCount > 0);
    }

    private void Close(bool save)
    {
        if (_closed) return;
        Closing?.Invoke();
        _closed = true;
        try
        {
            if (_writer != null && save) Doc.Save(_writer.Stream, false);
        }
        finally
        {
            if (_writer != null && _closeWriter) _writer.Close();
            _reader?.Close();
            Doc.Dispose();
        }
    }
}

/// <summary>A page of a PdfDocument.</summary>
public class PdfPage
{
    internal readonly PdfDocument Owner;
    internal readonly Sharp.PdfPage Page;

    internal PdfPage(PdfDocument owner, Sharp.PdfPage page)
    {
        Owner = owner;
        Page = page;
    }

    /// <summary>The page's /Rotate in degrees: 0, 90, 180 or 270.</summary>
    public int GetRotation() => ((Page.Rotate % 360) + 360) % 360;

    public PdfPage SetRotation(int degAngle)
    {
        Page.Rotate = degAngle;
        return this;
    }

    /// <summary>The media box.</summary>
    public Rectangle GetPageSize() => Rectangle.FromSharp(Page.MediaBox);

    internal Rectangle GetCropBox() => Rectangle.FromSharp(Page.HasCropBox ? Page.CropBox : Page.MediaBox);

    /// <summary>The crop box as the page is shown: width and height swapped for a page turned 90 or 270 degrees.</summary>
    public Rectangle GetPageSizeWithRotation()
    {
        var box = GetCropBox();
        return GetRotation() % 180 == 0
            ? new PageSize(box)
            : new PageSize(new Rectangle(box.GetX(), box.GetY(), box.GetHeight(), box.GetWidth()));
    }

    public PdfPage SetMediaBox(Rectangle rectangle)
    {
        Page.MediaBox = rectangle.ToSharp();
        return this;
    }

    public PdfPage SetCropBox(Rectangle rectangle)
    {
        Page.CropBox = rectangle.ToSharp();
        return this;
    }

    public PdfDictionary GetPdfObject() => new PdfDictionary(Page);

    public PdfResources GetResources() => new PdfResources(Page.Resources);

    /// <summary>A new, empty content stream drawn before the page's own content.</summary>
    public PdfStream NewContentStreamBefore() => NewContentStream(Page.Contents.PrependContent());

    /// <summary>A new, empty content stream drawn after the page's own content.</summary>
    internal PdfStream NewContentStreamAfter() => NewContentStream(Page.Contents.AppendContent());

    /// <summary>Gives the new content a stream; a newline, as PDFsharp writes an empty compressed stream as bad Flate data.</summary>
    private static PdfStream NewContentStream(Sharp.PdfDictionary content)
    {
        if (content.Stream == null) content.CreateStream(new[] { (byte)'\n' });
        return new PdfStream(content);
    }

    /// <summary>
    /// The page's content and resources as one form XObject of toDocument, with the crop box as its bounding
    /// box. The page's /Rotate is not applied.
    /// </summary>
    public PdfFormXObject CopyAsFormXObject(PdfDocument toDocument)
    {
        int pageNum = Owner.Doc.Pages.Cast<Sharp.PdfPage>().ToList().IndexOf(Page) + 1;
        var target = toDocument.Doc;
        var imported = target.AddPage(Owner.ImportablePage(pageNum));
        try
        {
            using var content = new MemoryStream();
            foreach (var part in imported.Contents)
            {
                var bytes = part.Stream?.UnfilteredValue;
                if (bytes == null) continue;
                content.Write(bytes);
                content.WriteByte((byte)'\n');
            }
            var box = imported.HasCropBox ? imported.CropBox : imported.MediaBox;
            var form = new Sharp.PdfDictionary(target);
            form.Elements["/Type"] = new Sharp.PdfName("/XObject");
            form.Elements["/Subtype"] = new Sharp.PdfName("/Form");
            form.Elements["/BBox"] = new Sharp.PdfRectangle(new PdfSharp.Drawing.XPoint(box.X1, box.Y1), new PdfSharp.Drawing.XPoint(box.X2, box.Y2));
            var resources = imported.Elements["/Resources"];
            if (resources != null) form.Elements["/Resources"] = resources;
            form.CreateStream(content.ToArray());
            target.Internals.AddObject(form);
            return new PdfFormXObject(form);
        }
        finally
        {
            target.Pages.Remove(imported);
        }
    }
}
