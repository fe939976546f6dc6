// Stands in for iText 7 (iText.Kernel.Utils: PdfMerger, PdfMergerProperties, PdfSplitter, PageRange). Pages are
// copied with PDFsharp's page import.
using iText.Kernel.Pdf;

namespace iText.Kernel.Utils;

public class PdfMergerProperties
{
    internal bool MergeOutlines = true;
    internal bool CloseSrcDocuments;

    /// <summary>Accepted; PDFsharp's page import copies no document-level scripts.</summary>
    public PdfMergerProperties SetMergeScripts(bool mergeScripts) => this;

    /// <summary>Accepted; PDFsharp's page import copies no structure tags.</summary>
    public PdfMergerProperties SetMergeTags(bool mergeTags) => this;

    /// <summary>Whether bookmarks pointing at merged pages are copied (the default).</summary>
    public PdfMergerProperties SetMergeOutlines(bool mergeOutlines)
    {
        MergeOutlines = mergeOutlines;
        return this;
    }

    /// <summary>Whether Merge closes each source document after copying from it.</summary>
    public PdfMergerProperties SetCloseSrcDocuments(bool closeSourceDocuments)
    {
        CloseSrcDocuments = closeSourceDocuments;
        return this;
    }
}

/// <summary>Appends pages of other documents to one document.</summary>
public class PdfMerger
{
    private readonly PdfDocument _destination;
    private readonly PdfMergerProperties _properties;

    public PdfMerger(PdfDocument pdfDocument) : this(pdfDocument, new PdfMergerProperties())
    {
    }

    public PdfMerger(PdfDocument pdfDocument, PdfMergerProperties properties)
    {
        _destination = pdfDocument;
        _properties = properties ?? new PdfMergerProperties();
    }

    /// <summary>Appends pages fromPage..toPage (1-based, inclusive) of from.</summary>
    public PdfMerger Merge(PdfDocument from, int fromPage, int toPage)
    {
        var copies = from.CopyPagesTo(fromPage, toPage, _destination);
        if (_properties.MergeOutlines) CopyOutlines(from, fromPage, copies);
        if (_properties.CloseSrcDocuments) from.Close();
        return this;
    }

    /// <summary>Copies the source's bookmarks that point at one of the copied pages, keeping their nesting.</summary>
    private void CopyOutlines(PdfDocument from, int fromPage, IList<PdfPage> copies)
    {
        var pageMap = new Dictionary<PdfSharp.Pdf.PdfPage, PdfSharp.Pdf.PdfPage>(ReferenceEqualityComparer.Instance);
        for (int i = 0; i < copies.Count; i++) pageMap[from.Doc.Pages[fromPage - 1 + i]] = copies[i].Page;

        void Copy(PdfSharp.Pdf.PdfOutlineCollection source, PdfSharp.Pdf.PdfOutlineCollection target)
        {
            foreach (var outline in source)
            {
                // A bookmark to a page not copied is left out; its children move up to its place.
                var into = outline.DestinationPage != null && pageMap.TryGetValue(outline.DestinationPage, out var page)
                    ? target.Add(outline.Title, page).Outlines
                    : target;
                if (outline.HasChildren) Copy(outline.Outlines, into);
            }
        }

        if (from.Doc.Outlines.Count > 0) Copy(from.Doc.Outlines, _destination.Doc.Outlines);
    }
}

/// <summary>Splits a document into documents of page ranges, each written to the writer GetNextPdfWriter gives.</summary>
public class PdfSplitter
{
    private readonly PdfDocument _source;

    public PdfSplitter(PdfDocument pdfDocument)
    {
        _source = pdfDocument;
    }

    /// <summary>The writer for the next part; override to choose where each part goes.</summary>
    protected virtual PdfWriter GetNextPdfWriter(PageRange documentPageRange) =>
        new PdfWriter(new MemoryStream());

    /// <summary>Parts of pageCount pages each (the last may be shorter), left open for the caller to close.</summary>
    public virtual IList<PdfDocument> SplitByPageCount(int pageCount)
    {
        if (pageCount < 1) throw new ArgumentOutOfRangeException(nameof(pageCount));
        var ranges = new List<PageRange>();
        int total = _source.GetNumberOfPages();
        for (int start = 1; start <= total; start += pageCount)
            ranges.Add(new PageRange().AddPageSequence(start, Math.Min(start + pageCount - 1, total)));
        return ExtractPageRanges(ranges);
    }

    /// <summary>One part per range, left open for the caller to close.</summary>
    public virtual IList<PdfDocument> ExtractPageRanges(IList<PageRange> pageRanges)
    {
        var parts = new List<PdfDocument>();
        int total = _source.GetNumberOfPages();
        foreach (var range in pageRanges)
        {
            var part = new PdfDocument(GetNextPdfWriter(range));
            foreach (int page in range.GetQualifyingPageNums(total)) _source.CopyPagesTo(page, page, part);
            parts.Add(part);
        }
        return parts;
    }
}

/// <summary>Page numbers written as "1-3, 5, 8-": single pages, closed and open-ended sequences.</summary>
public class PageRange
{
    private readonly List<(int Start, int End)> _sequences = new();

    internal PageRange()
    {
    }

    public PageRange(string pageRange)
    {
        foreach (string part in (pageRange ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries))
        {
            int dash = part.IndexOf('-');
            if (dash < 0)
            {
                int page = int.Parse(part);
                _sequences.Add((page, page));
            }
            else
            {
                string end = part[(dash + 1)..].Trim();
                _sequences.Add((int.Parse(part[..dash]), end.Length == 0 ? int.MaxValue : int.Parse(end)));
            }
        }
    }

    internal PageRange AddPageSequence(int startPageNumber, int endPageNumber)
    {
        _sequences.Add((startPageNumber, endPageNumber));
        return this;
    }

    /// <summary>The pages of the range that exist in a document of numOfPages pages, in order.</summary>
    internal IList<int> GetQualifyingPageNums(int numOfPages)
    {
        var pages = new List<int>();
        foreach (var (start, end) in _sequences)
        {
            for (int page = Math.Max(start, 1); page <= Math.Min(end, numOfPages); page++) pages.Add(page);
        }
        return pages;
    }
}
