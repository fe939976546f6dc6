/*
 * Body for posting a note. It carries the note text, tags, file attachments, and the id and type
 * of the object the note is posted against, each under a fixed JSON key.
 */
namespace Alvinex.Core.Models.Rentvine.PostParameters;

using System.Text.Json.Serialization;

using Alvinex.Core.Enums.Rentvine;

public class NotePostParameters
{
    [JsonPropertyName("fileAttachments")]
    public List<string>? FileAttachments { get; set; }

    [JsonPropertyName("tags")]
    public List<string>? Tags { get; set; }

    [JsonPropertyName("note")]
    public string? Note { get; set; }

    [JsonPropertyName("objectID")]
    public string? ObjectID { get; set; }

    [JsonPropertyName("objectTypeID")]
    public NoteObjectTypeID? ObjectTypeID { get; set; }
}
