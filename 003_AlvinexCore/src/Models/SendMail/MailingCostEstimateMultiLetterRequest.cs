using Alvinex.Core.Models.MailFuze;

namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// A cost estimate for a letter of several parts; the estimate-side sibling of
/// MailingPreviewMultiRequest.
/// </summary>
public class MailingCostEstimateMultiLetterRequest : MailingPreviewRequest
{
    public IEnumerable<LetterPart> LetterParts { get; set; } = Array.Empty<LetterPart>();
}
