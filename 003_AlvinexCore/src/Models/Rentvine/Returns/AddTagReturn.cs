/*
 * Holds the JSON reply for an added tag, mapping the nested "tag" object's tagID and name to
 * string properties.
 */
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns
{
    public class AddTagReturn
    {
        [JsonPropertyName("tag")]
        public TagData Tag { get; set; }

        public class TagData
        {
            [JsonPropertyName("tagID")]
            public string TagID { get; set; }

            [JsonPropertyName("name")]
            public string Name { get; set; }
        }
    }
}
