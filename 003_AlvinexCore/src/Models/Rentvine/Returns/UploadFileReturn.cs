/*
 * Models the response to a file upload: a single file record whose id, size, flags and creation
 * time are all strings.
 */
namespace Alvinex.Core.Models.Rentvine.Returns;

using System.Text.Json.Serialization;

public class UploadFileReturn
{
    /// <summary>
    /// This is null when the response lacks a file key, so check it before reading FileID.
    /// </summary>
    [JsonPropertyName("file")]
    public FileData? File { get; set; }

    public class FileData
    {
        [JsonPropertyName("fileID")]
        public string? FileID { get; set; }

        [JsonPropertyName("fileSourceID")]
        public string? FileSourceID { get; set; }

        [JsonPropertyName("isAttachable")]
        public string? IsAttachable { get; set; }

        [JsonPropertyName("title")]
        public string? Title { get; set; }

        [JsonPropertyName("fileName")]
        public string? FileName { get; set; }

        [JsonPropertyName("fileType")]
        public string? FileType { get; set; }

        /// <summary>
        /// The size, like the IsImage and IsPublic flags, is text, so parse it before any numeric
        /// use.
        /// </summary>
        [JsonPropertyName("fileSize")]
        public string? FileSize { get; set; }

        [JsonPropertyName("userID")]
        public string? UserID { get; set; }

        [JsonPropertyName("isImage")]
        public string? IsImage { get; set; }

        [JsonPropertyName("isPublic")]
        public string? IsPublic { get; set; }

        [JsonPropertyName("previewFileName")]
        public string? PreviewFileName { get; set; }

        /// <summary>
        /// The creation time is raw text in the response's own format.
        /// </summary>
        [JsonPropertyName("dateTimeCreated")]
        public string? DateTimeCreated { get; set; }
    }
}
