using Alvinex.Core.Models.MailFuze;

namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Represents a request to preview multiple mailings on the Rent Manager platform.
/// </summary>
public class MailingPreviewMultiRentManagerExtendedRequest : MailingPreviewMultiRequest
{
    /// <summary>
    /// A list of <see cref="RecipientInfo"/> that represent the data of a Rent Manager Recipient.
    /// </summary>
    public List<RecipientInfo> RecipientIds { get; set; } = [];
}
