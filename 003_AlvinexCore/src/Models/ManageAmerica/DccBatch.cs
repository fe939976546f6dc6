/*
 * Holds one batch's summary, with its id, name, document count, template, creator, creation time
 * and community; the string fields start empty, so they are not null unless a caller sets them to
 * null.
 */
namespace Alvinex.Core.Models.ManageAmerica;

public class DccBatch
{
    public int BatchId { get; set; }

    public string BatchName { get; set; } = string.Empty;

    public int DocumentCount { get; set; }

    public int TemplateId { get; set; }

    public string UserKey { get; set; } = string.Empty;

    public string CreatedBy { get; set; } = string.Empty;

    public DateTime CreatedDate { get; set; }

    public int CommunityId { get; set; }

    public string CommunityName { get; set; } = string.Empty;
}
