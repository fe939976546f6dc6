namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Represents a request to preview multiple mailings to their recipients in Manage America.
/// </summary>
public class MailingPreviewMultiManageAmericaRequest : MailingPreviewMultiRequest
{
    /// <summary>
    /// A list of <see cref="ManageAmericaBatchInfo"/> that represent the data of a Manage America Batch.
    /// </summary>
    public List<ManageAmericaBatchInfo> Batches 
    {
        get => _batches;
        set => _batches = value;
    }
    /// <summary>
    /// Batch objects are also used as keys of BatchRecipientDocuments, so their equality rules
    /// decide which entries are treated as the same batch.
    /// </summary>
    private List<ManageAmericaBatchInfo> _batches = [];

    /// <summary>
    /// A list of <see cref="ManageAmericaRecipientDocument"/> that represent the data of a Manage America Batch's Recipient document IDs.
    /// </summary>
    public Dictionary<ManageAmericaBatchInfo, IList<ManageAmericaRecipientDocument>> BatchRecipientDocuments { get; set; } = [];

    /// <summary>
    /// This override replaces the base list with this class's own initialized list.
    /// </summary>
    public override List<int> Recipients { get; set; } = [];

    /// <summary>
    /// The portion of the Manage America template ID that is used to specify which company they belong to.
    /// </summary>
    public string CompanyId { get; set; } = string.Empty;
}

/// <summary>
/// Document that represents a Manage America Batch's Recipient
/// </summary>
public class ManageAmericaRecipientDocument
{
    /// <summary>
    /// The recipient document Id from Manage America.
    /// </summary>
    public int DocumentId { get; set; }

    /// <summary>
    /// The portion of the Manage America template ID that is used to specify which company they belong to.
    /// </summary>
    public string CompanyId { get; set; } = string.Empty;
}

/// <summary>
/// Document that represents a Manage America Batch
/// </summary>
public class ManageAmericaBatchInfo
{
    /// <summary>
    /// The Batch Id from Manage America.
    /// </summary>
    public int BatchId { get; set; }

    /// <summary>
    /// <para><b>Production Batch:</b> The total number of invoice IDs in the batch.</para>
    /// 
    /// <para><b>Preview Batch:</b>
    /// The count of required invoice IDs for generating previews.<br />
    /// Always <b>2</b>: 
    /// <list type="number">
    /// <item>(Index [0]): For preview pages 1 - n (inclusively from "start" to "end")</item>
    /// <item>(Index [1]): For the last preview page</item>
    /// </list></para>
    /// 
    /// <para><b>Review:</b> Useful for verifying and tracking batch content.</para>
    /// <para><b>Guidance:</b> For batch mailing setups, ensure <c>DocumentCount</c> aligns with included invoice IDs.</para>
    /// </summary>
    public int DocumentCount { get; set; }

    /// <summary>
    /// Equality depends only on BatchId, and GetHashCode depends on the same field to stay
    /// consistent with it. If another field is added to Equals, it must also be added to the hash.
    /// </summary>
    public override bool Equals(object? obj)
    {
        return Equals(obj as ManageAmericaBatchInfo);
    }

    public bool Equals(ManageAmericaBatchInfo? other)
    {
        return other != null && BatchId == other.BatchId;
    }

    public override int GetHashCode()
    {
        unchecked
        {
            // The result is 589 + BatchId. For example, BatchId 10 gives 599. The unchecked block
            // lets a large BatchId wrap around instead of throwing.
            return (19 * 31) + BatchId.GetHashCode();
        }
    }
}
