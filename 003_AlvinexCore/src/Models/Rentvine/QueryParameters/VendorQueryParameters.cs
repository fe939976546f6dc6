/*
 * Vendor query options: an active filter, the page number and size, and a list of related data to
 * include, all nullable so unset ones stay null.
 */
namespace Alvinex.Core.Models.Rentvine.QueryParameters;

using System.Text.Json.Serialization;

using Alvinex.Core.Enums.Rentvine;

public class VendorQueryParameters
{
    [JsonPropertyName("isActive")]
    public ActiveFilter? IsActive { get; set; }

    [JsonPropertyName("page")]
    public int? Page { get; set; }

    [JsonPropertyName("pageSize")]
    public int? PageSize { get; set; }

    [JsonPropertyName("includes")]
    public VendorIncludes[]? Includes { get; set; }
}
