/*
 * Filters a file query by object type, object id and path id, and lists which related data to
 * include; any value left unset stays null.
 */
namespace Alvinex.Core.Models.Rentvine.QueryParameters;

using System.Text.Json.Serialization;

using Alvinex.Core.Enums.Rentvine;

public class FileQueryParameters
{
    [JsonPropertyName("objectTypeID")]
    public FileObjectTypeID? ObjectTypeID { get; set; }

    [JsonPropertyName("objectID")]
    public int? ObjectID { get; set; }

    [JsonPropertyName("pathID")]
    public int? PathID { get; set; }
    [JsonPropertyName("includes")]
    public FileIncludes[]? Includes { get; set; }
}
