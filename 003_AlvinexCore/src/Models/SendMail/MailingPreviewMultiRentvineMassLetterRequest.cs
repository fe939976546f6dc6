namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Represents a request to preview multiple mailings to their recipients on Rentvine.
/// </summary>
public class MailingPreviewMultiRentvineMassLetterRequest : MailingPreviewMultiRequest
{
    /// <summary>
    /// A list of <see cref="RentvineMassLetterBatchInfo"/> that represent the data of a Rentvine Mass mail Batch.
    /// </summary>
    public List<RentvineMassLetterBatchInfo> Batches { get; set; } = [];

    /// <summary>
    /// This override replaces the base list with this class's own initialized list.
    /// </summary>
    public override List<int> Recipients { get; set; } = [];

    /// <summary>
    /// The Sub-Domain that represents the Rentvine Instance the batch belongs to.
    /// </summary>
    public string Subdomain { get; set; } = string.Empty;
}

/// <summary>
/// Represents the complete batch of recipients of a Mass Mail Letter
/// </summary>
public class RentvineMassLetterBatchInfo
{
    /// <summary>
    /// The internal ID of the bulk letter.
    /// </summary>
    public int BulkLetterID { get; set; }

    /// <summary>
    /// The internal ID of the Object Type that the letter was being mailed to.
    /// </summary>
    public int ObjectTypeID { get; set; }

    /// <summary>
    /// The name of the Object Type that the letter was being mailed to.
    /// </summary>
    required public string ObjectType { get; set; }

    /// <summary>
    /// The internal ID of the Template Object Type that the letter was being mailed to.
    /// </summary>
    public int TemplateObjectTypeID { get; set; }

    /// <summary>
    /// The total number of documents in a batch.
    /// </summary>
    public int DocumentCount { get; set; }
    /// <summary>
    /// Indicates if the LetterID values were generated from a Preview or Production batch
    /// </summary>
    required public string Mode { get; set; }

    /// <summary>
    /// Each item of the list represents the Letter ID of the mailing
    /// </summary>    
    public List<int> LetterIDs { get; set; } = [];
}
