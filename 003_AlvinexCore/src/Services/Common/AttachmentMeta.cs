namespace Alvinex.Core.Services.Common;

/// <summary>
/// What is known of a stored attachment; kept as meta.json beside the file it describes.
/// </summary>
public class AttachmentMeta
{
    public Guid FileGuid { get; set; }
    public string FileNameWithoutExtension { get; set; } = string.Empty;
    public string FileType { get; set; } = string.Empty;
    public string FileName { get; set; } = string.Empty;
    public long FileSize { get; set; }
    public string ContentType { get; set; } = string.Empty;
    public DateTime CreatedOn { get; set; }
}
