/*
 * Body for creating a tag, carrying only its name under the key "name".
 */
namespace Alvinex.Core.Models.Rentvine.PostParameters;

using System.Text.Json.Serialization;

public class TagPostParameters
{
    [JsonPropertyName("name")]
    public string? Name { get; set; }
}
