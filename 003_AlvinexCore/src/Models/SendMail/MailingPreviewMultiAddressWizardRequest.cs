using Alvinex.Core.Models.MailFuze;

namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Defines the page ranges for each letter.
/// </summary>
public class MailingPreviewMultiAddressWizardRequest : MailingPreviewMultiRequest
{
    /// <summary>
    /// A list of <see cref="LetterPageRange"/> that represent the data of a Letter and its page ranges.
    /// </summary>
    public List<LetterPageRange> LetterRanges { get; set; } = [];
}
