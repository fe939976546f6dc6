/*
 * Pages a letter query and narrows it by earliest creation time, object type ids and letter
 * template ids.
 */
namespace Alvinex.Core.Models.Rentvine.QueryParameters;

using System.Text.Json.Serialization;

public class MassLetterQueryParameters
{
    [JsonPropertyName("page")]
    public int? Page { get; set; }

    [JsonPropertyName("pageSize")]
    public int? PageSize { get; set; }

    /// <summary>
    /// System.Text.Json writes this value according to its Kind: a Utc value gets a Z suffix, and
    /// an Unspecified value carries no offset.
    /// </summary>
    [JsonPropertyName("dateTimeCreatedMin")]
    public DateTime? DateTimeCreatedMin { get; set; }

    [JsonPropertyName("objectTypeIDs")]
    public List<string>? ObjectTypeIDs { get; set; }

    [JsonPropertyName("letterTemplateIDs")]
    public List<string>? LetterTemplateIDs { get; set; }
}
