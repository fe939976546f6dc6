/*
 * Template query options: an active filter, the page number and size, and a template object type.
 * Unlike the owner, tenant and vendor queries, it has no includes list.
 */
namespace Alvinex.Core.Models.Rentvine.QueryParameters;

using System.Text.Json.Serialization;

using Alvinex.Core.Enums.Rentvine;

public class TemplateQueryParameters
{
    [JsonPropertyName("isActive")]
    public ActiveFilter? IsActive { get; set; }

    [JsonPropertyName("page")]
    public int? Page { get; set; }

    [JsonPropertyName("pageSize")]
    public int? PageSize { get; set; }

    [JsonPropertyName("templateObjectTypeID")]
    public TemplateObjectTypeID? TemplateObjectTypeID { get; set; }
}
