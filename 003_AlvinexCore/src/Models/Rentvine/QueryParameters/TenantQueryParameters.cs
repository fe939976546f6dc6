/*
 * Tenant query options with the same shape as the owner and vendor queries: an active filter,
 * paging, and the related data to include.
 */
namespace Alvinex.Core.Models.Rentvine.QueryParameters;

using System.Text.Json.Serialization;

using Alvinex.Core.Enums.Rentvine;

public class TenantQueryParameters
{
    [JsonPropertyName("isActive")]
    public ActiveFilter? IsActive { get; set; }

    [JsonPropertyName("page")]
    public int? Page { get; set; }

    [JsonPropertyName("pageSize")]
    public int? PageSize { get; set; }

    [JsonPropertyName("includes")]
    public TenantIncludes[]? Includes { get; set; }
}
