namespace Alvinex.Core.Models.Utilities.PdfUtilities;

/// <summary>
/// A document class's page size in inches (8.5 x 11 for a letter).
/// </summary>
public class DocumentClassDimensions
{
    public float DocumentWidth { get; set; }
    public float DocumentHeight { get; set; }
}
