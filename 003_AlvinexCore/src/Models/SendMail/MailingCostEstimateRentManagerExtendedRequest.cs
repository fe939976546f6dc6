namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Represents a request for a Rent Manager Extended mail cost estimate
/// </summary>
public class MailingCostEstimateRentManagerExtendedRequest : MailingCostEstimateMultiLetterRequest
{
    /// <summary>
    /// A list of <see cref="RecipientInfo"/> that represent the data of a Rent Manager Recipient.
    /// </summary>
    public List<RecipientInfo> RecipientIds { get; set; } = [];
}
