/*
 * Describes one document with its resident, site, community and postal address; every text field
 * is nullable, so readers must handle missing values.
 */
namespace Alvinex.Core.Models.ManageAmerica;

public class DccDocument
{
    public int DocumentId { get; set; }

    public string? ResidentName { get; set; }

    public string? SiteName { get; set; }

    public int CommunityId { get; set; }

    public string? CommunityName { get; set; }

    public string? Address1 { get; set; }

    public string? Address2 { get; set; }

    public string? City { get; set; }

    public string? State { get; set; }

    public string? ZIP { get; set; }

    public string? County { get; set; }
}
