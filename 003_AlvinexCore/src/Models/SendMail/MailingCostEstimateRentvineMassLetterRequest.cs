namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Represents a request for a Rentvine Mass Mailing mail cost estimate
/// </summary>
public class MailingCostEstimateRentvineMassLetterRequest : MailingCostEstimateMultiLetterRequest
{
    /// <summary>
    /// Which Index of <see cref="Batches"/> are we currently working with
    /// </summary>
    public int CurrentBatchIndex { get; set; }

    /// <summary>
    /// A list of <see cref="RentvineMassLetterBatchInfo"/> that represent the data of a Rentvine Mass mail Batch
    /// </summary>
    public List<RentvineMassLetterBatchInfo> Batches { get; set; } = [];
}
