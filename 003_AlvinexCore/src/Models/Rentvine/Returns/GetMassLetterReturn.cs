/*
 * Reads one bulk letter from the Rentvine API with its output file, and adds a computed ObjectType
 * that turns the object type text into the matching enum member name. That getter needs no setup
 * and recomputes on each read. The other fields are raw strings, plus a list of object IDs.
 */
using System.Text.Json.Serialization;
using System.Collections.Generic;
using Alvinex.Core.Enums.Rentvine;
using System;

namespace Alvinex.Core.Models.Rentvine.Returns
{
    public class GetMassLetterReturn
    {
        [JsonPropertyName("bulkLetter")]
        public BulkLetterData BulkLetter { get; set; }

        [JsonPropertyName("file")]
        public FileData File { get; set; }

        public class BulkLetterData
        {
            [JsonPropertyName("bulkLetterID")]
            public string BulkLetterID { get; set; }

            [JsonPropertyName("isProcessed")]
            public string IsProcessed { get; set; }

            [JsonPropertyName("letterTemplateID")]
            public string LetterTemplateID { get; set; }

            [JsonPropertyName("objectTypeID")]
            public string ObjectTypeID { get; set; }

            // Added property to return descriptive name
            public string ObjectType
            {
                // Read-only and without JsonPropertyName, so deserializing never sets it.
                // Serializing still writes it under the serializer's naming for "ObjectType".
                get
                {
                    // In typeof and the cast, ObjectTypeID resolves to the enum from
                    // Alvinex.Core.Enums.Rentvine, not the string property, since only types are
                    // looked up there. If the text is "7" and 7 is a defined member, that member's
                    // name is returned.
                    if (int.TryParse(ObjectTypeID, out int id) && Enum.IsDefined(typeof(ObjectTypeID), id))
                    {
                        return ((ObjectTypeID)id).ToString();
                    }
                    // Reached for null, non-numeric text such as "x", or a number with no enum
                    // member.
                    return "Unknown";
                }
            }

            [JsonPropertyName("templateObjectTypeID")]
            public string TemplateObjectTypeID { get; set; }

            [JsonPropertyName("title")]
            public string Title { get; set; }

            [JsonPropertyName("body")]
            public string Body { get; set; }

            /// <summary>
            /// Null when the key is absent; an empty JSON array gives an empty list.
            /// </summary>
            [JsonPropertyName("objectIDs")]
            public List<string> ObjectIDs { get; set; }

            /// <summary>
            /// Kept as one string; any structure inside it is left to the caller.
            /// </summary>
            [JsonPropertyName("inputs")]
            public string Inputs { get; set; }

            [JsonPropertyName("fileID")]
            public string FileID { get; set; }

            [JsonPropertyName("dateTimeCreated")]
            public string DateTimeCreated { get; set; }
        }

        public class FileData
        {
            [JsonPropertyName("fileID")]
            public string FileID { get; set; }

            [JsonPropertyName("fileSourceID")]
            public string FileSourceID { get; set; }

            [JsonPropertyName("isAttachable")]
            public string IsAttachable { get; set; }

            [JsonPropertyName("title")]
            public string Title { get; set; }

            [JsonPropertyName("fileName")]
            public string FileName { get; set; }

            [JsonPropertyName("fileType")]
            public string FileType { get; set; }

            [JsonPropertyName("fileSize")]
            public string FileSize { get; set; }

            [JsonPropertyName("userID")]
            public string UserID { get; set; }

            [JsonPropertyName("isImage")]
            public string IsImage { get; set; }

            [JsonPropertyName("isPublic")]
            public string IsPublic { get; set; }

            [JsonPropertyName("previewFileName")]
            public string PreviewFileName { get; set; }

            [JsonPropertyName("dateTimeCreated")]
            public string DateTimeCreated { get; set; }
        }
    }
}
