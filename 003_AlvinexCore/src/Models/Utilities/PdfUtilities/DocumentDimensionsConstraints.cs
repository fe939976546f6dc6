namespace Alvinex.Core.Models.Utilities.PdfUtilities;

/// <summary>
/// The page size a mailing's documents must have, whether they already have it, and whether a
/// page that does not fit may be scaled.
/// </summary>
public class DocumentDimensionsConstraints
{
    public DocumentClassDimensions TargetDocumentDimensions { get; set; } = new() { DocumentWidth = 8.5F, DocumentHeight = 11.0F };

    /// <summary>
    /// When false, the letter generators rescale each document to TargetDocumentDimensions.
    /// </summary>
    public bool ValidDocumentDimensions { get; set; }

    public bool ResizePermitted { get; set; }
}
