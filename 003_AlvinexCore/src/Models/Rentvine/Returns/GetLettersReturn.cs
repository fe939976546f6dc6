/*
 * Holds one generated letter from the Rentvine API and the stored file behind it, each as its own
 * nested object under the "letter" and "file" keys. All fields stay plain strings with no
 * conversion, so callers parse sizes, flags and timestamps.
 */
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns
{
    public class GetLettersReturn
    {
        [JsonPropertyName("letter")]
        public LetterData Letter { get; set; }

        [JsonPropertyName("file")]
        public FileData File { get; set; }

        public class LetterData
        {
            [JsonPropertyName("letterID")]
            public string LetterID { get; set; }

            [JsonPropertyName("bulkLetterID")]
            public string BulkLetterID { get; set; }

            [JsonPropertyName("templateObjectTypeID")]
            public string TemplateObjectTypeID { get; set; }

            [JsonPropertyName("objectID")]
            public string ObjectID { get; set; }

            [JsonPropertyName("subTemplateObjectTypeID")]
            public string SubTemplateObjectTypeID { get; set; }

            [JsonPropertyName("subObjectID")]
            public string SubObjectID { get; set; }

            /// <summary>
            /// Uses the same JSON key as FileData.FileID, so a caller can match the letter to its
            /// file block.
            /// </summary>
            [JsonPropertyName("fileID")]
            public string FileID { get; set; }
        }

        /// <summary>
        /// Separate type from GetMassLetterReturn.FileData despite identical keys, so a change to
        /// one does not carry over to the other.
        /// </summary>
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

            /// <summary>
            /// Size arrives as text and is null if the key is missing; parse it before any
            /// arithmetic.
            /// </summary>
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
