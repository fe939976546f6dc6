/*
 * Owner query options: an active filter, the page number and size, and the related data to
 * include, each null until set.
 */
namespace Alvinex.Core.Models.Rentvine.QueryParameters;

using System.Text.Json.Serialization;

using Alvinex.Core.Enums.Rentvine;

public class OwnerQueryParameters
{
    [JsonPropertyName("isActive")]
    public ActiveFilter? IsActive { get; set; }

    [JsonPropertyName("page")]
    public int? Page { get; set; }

    [JsonPropertyName("pageSize")]
    public int? PageSize { get; set; }

    [JsonPropertyName("includes")]
    public OwnerIncludes[]? Includes { get; set; }
}
