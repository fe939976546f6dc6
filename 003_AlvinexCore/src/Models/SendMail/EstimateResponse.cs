namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// The mailing cost estimate handed back for a request.
/// </summary>
public class EstimateResponse
{
    public int RecipientCount { get; set; }
    public int DocumentPageCount { get; set; }
    public decimal PerRecipientCost { get; set; }
    public decimal TotalCost { get; set; }
}
