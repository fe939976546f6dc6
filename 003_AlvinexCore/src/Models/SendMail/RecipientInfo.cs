namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Class used to store Recipient Info, mainly for batching purposes
/// </summary>
/// <param name="recipientId">The ID of the Recipient</param>
/// <param name="currentStageId">The ID of the current stage</param>
/// <param name="currentStageIsCommunicationSent">Indicates if the stage has had its communication sent</param>
/// <param name="currentStageTemplateId">The ID of the template on the current stage</param>
/// <param name="alternateEntityId">The AlternateEntity ID of the recipient and the stage and template of such stage.</param>
public class RecipientInfo(
    int recipientId,
    int? currentStageId,
    bool? currentStageIsCommunicationSent,
    int? currentStageTemplateId,
    int? alternateEntityId
)
{
    /// <summary>
    /// The ID of the Recipient
    /// </summary>
    public int RecipientId { get; set; } = recipientId;
    /// <summary>
    /// The ID of the current stage
    /// </summary>
    public int? CurrentStageId { get; set; } = currentStageId;
    /// <summary>
    /// Indicates if the stage has had its communication sent
    /// </summary>
    public bool? CurrentStageIsCommunicationSent { get; set; } = currentStageIsCommunicationSent;
    /// <summary>
    /// The ID of the template on the current stage
    /// </summary>
    public int? CurrentStageTemplateId { get; set; } = currentStageTemplateId;
    /// <summary>
    /// The AlternateEntity ID of the recipient and the stage and template of such stage.
    /// </summary>
    public int? AlternateEntityId { get; set; } = alternateEntityId;
}
