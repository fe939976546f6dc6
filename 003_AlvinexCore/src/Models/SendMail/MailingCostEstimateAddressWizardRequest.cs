namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Represents a request for an Address Wizard mail cost estimate
/// </summary>
public class MailingCostEstimateAddressWizardRequest : MailingCostEstimateMultiLetterRequest
{
    /// <summary>
    /// Represents the start and end page numbers for a letter, inclusive.
    /// </summary>
    public List<MailFuze.LetterPageRange> PageRanges { get; set; } = [];
}
