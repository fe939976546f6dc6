/*
 * Lease query options that hold only the list of related data to include.
 */
namespace Alvinex.Core.Models.Rentvine.QueryParameters;

using System.Text.Json.Serialization;

using Alvinex.Core.Enums.Rentvine;

public class LeaseQueryParameters
{
    [JsonPropertyName("includes")]
    public LeaseIncludes[]? Includes { get; set; }
}
