// Stands in for iText 7 (iText.Kernel.Events): the document events PdfDocument raises and the handler interface.
using iText.Kernel.Pdf;

namespace iText.Kernel.Events;

public class Event
{
    private readonly string _type;

    public Event(string type)
    {
        _type = type;
    }

    internal string GetEventType() => _type;
}

/// <summary>Raised by a PdfDocument; START_PAGE when a page is added to it (new or copied).</summary>
public class PdfDocumentEvent : Event
{
    public const string START_PAGE = "StartPdfPage";

    private readonly PdfDocument _document;
    private readonly PdfPage _page;

    public PdfDocumentEvent(string type, PdfDocument document, PdfPage page) : base(type)
    {
        _document = document;
        _page = page;
    }

    public PdfDocument GetDocument() => _document;

    public PdfPage GetPage() => _page;
}

public interface IEventHandler
{
    void HandleEvent(Event @event);
}
