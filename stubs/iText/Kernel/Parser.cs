// Stands in for iText 7 (iText.Kernel.Pdf.Canvas.Parser and its .Data and .Listener namespaces). The processor
// reads a page's content with PDFsharp's ContentReader and reports each image it paints, including images inside
// form XObjects, to the listener.
using iText.Kernel.Pdf;
using iText.Kernel.Pdf.Canvas.Parser.Data;
using iText.Kernel.Pdf.Canvas.Parser.Listener;
using PdfSharp.Pdf.Content;
using PdfSharp.Pdf.Content.Objects;
using Sharp = PdfSharp.Pdf;

namespace iText.Kernel.Pdf.Canvas.Parser
{
    public enum EventType
    {
        BEGIN_TEXT,
        RENDER_TEXT,
        END_TEXT,
        RENDER_IMAGE,
        RENDER_PATH,
        CLIP_PATH_CHANGED,
    }

    public class PdfCanvasProcessor
    {
        private const int MaxFormDepth = 32;
        private readonly IEventListener _listener;

        public PdfCanvasProcessor(IEventListener eventListener)
        {
            _listener = eventListener ?? throw new ArgumentNullException(nameof(eventListener));
        }

        /// <summary>Reports the page's images (RENDER_IMAGE) in the order the content paints them.</summary>
        public void ProcessPageContent(PdfPage page)
        {
            Walk(ContentReader.ReadContent(page.Page), page.Page.Resources, 0);
        }

        private void Walk(CSequence sequence, Sharp.PdfDictionary resources, int depth)
        {
            foreach (CObject item in sequence)
            {
                if (item is CSequence nested)
                {
                    Walk(nested, resources, depth);
                    continue;
                }
                if (item is not COperator op || op.OpCode.Name != "Do" || op.Operands.Count == 0 || op.Operands[0] is not CName name)
                    continue;
                var xObjects = resources?.Elements.GetDictionary("/XObject");
                if (xObjects?.Elements.GetObject(name.Name) is not Sharp.PdfDictionary xObject) continue;
                string subtype = xObject.Elements.GetName("/Subtype");
                if (subtype == "/Image")
                {
                    Report(new ImageRenderInfo(new PdfName(name.Name.TrimStart('/'))), EventType.RENDER_IMAGE);
                }
                else if (subtype == "/Form" && depth < MaxFormDepth && xObject.Stream != null)
                {
                    var formResources = xObject.Elements.GetDictionary("/Resources") ?? resources;
                    Walk(ContentReader.ReadContent(xObject.Stream.UnfilteredValue), formResources, depth + 1);
                }
            }
        }

        private void Report(IEventData data, EventType type)
        {
            var supported = _listener.GetSupportedEvents();
            if (supported == null || supported.Contains(type)) _listener.EventOccurred(data, type);
        }
    }
}

namespace iText.Kernel.Pdf.Canvas.Parser.Data
{
    public interface IEventData
    {
    }

    /// <summary>An image painted by the content, known by the name it has in the resources.</summary>
    public class ImageRenderInfo : IEventData
    {
        private readonly PdfName _resourceName;

        internal ImageRenderInfo(PdfName resourceName)
        {
            _resourceName = resourceName;
        }

        public PdfName GetImageResourceName() => _resourceName;
    }
}

namespace iText.Kernel.Pdf.Canvas.Parser.Listener
{
    public interface IEventListener
    {
        void EventOccurred(IEventData data, EventType type);

        /// <summary>The events wanted; Nothing means all.</summary>
        ICollection<EventType> GetSupportedEvents();
    }
}
