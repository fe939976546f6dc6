using Alvinex.Core.Models.MailFuze;

namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Represents a request to preview multiple mailings.
/// </summary>
public class MailingPreviewMultiRequest : MailingPreviewRequest
{
    /// <summary>
    /// The number of previews to generate.
    /// </summary>
    public int PreviewCount { get; set; }

    /// <summary>
    /// The parts of the letters to preview.
    /// </summary>
    public IEnumerable<LetterPart> LetterParts { get; set; } = Array.Empty<LetterPart>();
}
