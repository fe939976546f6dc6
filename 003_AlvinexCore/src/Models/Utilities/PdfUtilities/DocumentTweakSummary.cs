namespace Alvinex.Core.Models.Utilities.PdfUtilities;

/// <summary>
/// The tweaks of a document's pages, keyed by page number from 1; pages that fit are absent.
/// </summary>
public class DocumentTweakSummary
{
    public Dictionary<int, PageTweak> PageTweaks { get; set; } = new();
    public bool NeedsRotation { get; set; }
    public bool NeedsResize { get; set; }
}
