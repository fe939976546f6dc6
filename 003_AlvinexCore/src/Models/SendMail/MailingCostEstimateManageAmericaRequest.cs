namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Represents a request for a Manage America mail cost estimate
/// </summary>
public class MailingCostEstimateManageAmericaRequest : MailingCostEstimateMultiLetterRequest
{
    /// <summary>
    /// Which Index of <see cref="Batches"/> are we currently working with
    /// </summary>
    public int CurrentBatchIndex { get; set; }

    /// <summary>
    /// A list of <see cref="ManageAmericaBatchInfo"/> that represent the data of a Manage America Batch
    /// </summary>
    public List<ManageAmericaBatchInfo> Batches { get; set; } = [];
}
