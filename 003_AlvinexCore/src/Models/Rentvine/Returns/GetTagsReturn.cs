/*
 * Maps a tag result for System.Text.Json: a "tag" object holding an id and a name, plus a sibling
 * "token" string. Any absent key stays null.
 */
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns;

public class GetTagsReturn
{
    [JsonPropertyName("tag")]
    public TagData? Tag { get; set; }

    [JsonPropertyName("token")]
    public string? Token { get; set; }

    public class TagData
    {
        [JsonPropertyName("tagID")]
        public string? TagID { get; set; }

        [JsonPropertyName("name")]
        public string? Name { get; set; }
    }
}
