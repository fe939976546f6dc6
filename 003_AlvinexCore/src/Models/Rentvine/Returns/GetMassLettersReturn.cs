/*
 * Lighter bulk-letter record from the Rentvine API, with only the "bulkLetter" block. It has the
 * same ObjectType lookup as GetMassLetterReturn but no body, object list, inputs or file block.
 */
using System.Text.Json.Serialization;
using Alvinex.Core.Enums.Rentvine;
using System;

namespace Alvinex.Core.Models.Rentvine.Returns
{
    public class GetMassLettersReturn
    {
        [JsonPropertyName("bulkLetter")]
        public BulkLetterData BulkLetter { get; set; }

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
                // Written the same as GetMassLetterReturn.BulkLetterData's getter, so a change to
                // one should be made in both. Null, non-numeric or undefined values yield
                // "Unknown".
                get
                {
                    if (int.TryParse(ObjectTypeID, out int id) && Enum.IsDefined(typeof(ObjectTypeID), id))
                    {
                        return ((ObjectTypeID)id).ToString();
                    }
                    return "Unknown";
                }
            }

            [JsonPropertyName("templateObjectTypeID")]
            public string TemplateObjectTypeID { get; set; }

            [JsonPropertyName("title")]
            public string Title { get; set; }

            /// <summary>
            /// Only the file's ID is present here, with no file block to match it against.
            /// </summary>
            [JsonPropertyName("fileID")]
            public string FileID { get; set; }

            [JsonPropertyName("dateTimeCreated")]
            public string DateTimeCreated { get; set; }
        }
    }
}
