/*
 * Carries one batch's header fields together with a single page of its documents, which PageNumber
 * and DocsPerPage identify.
 */
namespace Alvinex.Core.Models.ManageAmerica;

public class DccBatchDetails
{
    public int BatchId { get; set; }

    public string BatchName { get; set; } = string.Empty;

    public int TemplateId { get; set; }

    public string TemplateName { get; set; } = string.Empty;

    public string UserKey { get; set; } = string.Empty;

    public string CreatedBy { get; set; } = string.Empty;

    public DateTime CreatedDate { get; set; }

    /// <summary>
    /// This count is stored on its own and is not computed from Documents, so it can differ from
    /// Documents.Count.
    /// </summary>
    public int DocumentCount { get; set; }

    public List<object> DomainEvents { get; set; } = new ();

    public int PageNumber { get; set; }

    public int DocsPerPage { get; set; }

    public List<DccDocument> Documents { get; set; } = new ();
}
