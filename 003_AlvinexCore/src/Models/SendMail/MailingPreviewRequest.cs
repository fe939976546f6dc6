using System.ComponentModel.DataAnnotations;

namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// Represents a request to preview a mailing to its recipients.
/// </summary>
public class MailingPreviewRequest
{
    /// <summary>
    /// The IDs of the recipients of the mailing.
    /// </summary>
    [Required]
    public virtual List<int> Recipients { get; set; } = [];

    /// <summary>
    /// The document class of the mailing.
    /// </summary>
    [Required]
    public int DocumentClass { get; set; } = -1;

    /// <summary>
    /// The print option of the mailing.
    /// </summary>
    [Required]
    public int PrintOption { get; set; } = -1;
}
