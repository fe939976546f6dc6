/*
 * Describes the JSON body returned after a note is added, read with System.Text.Json: a note
 * record, a list of file attachment entries and a list of tag strings. Each property is tied to
 * its camelCase JSON key by JsonPropertyName, so renaming a C# property keeps the mapping, but
 * changing an attribute string breaks it. Every scalar value, including IDs, flags, sizes and
 * timestamps, is declared as string, so any conversion happens in the code that reads these
 * objects. A key absent from the response leaves the matching property null, and that includes
 * both lists.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns
{
    public class AddNoteReturn
    {
        /// <summary>
        /// Uses the same JSON key "note" as the string field inside NoteData; the nesting level
        /// keeps them apart, and this outer one holds the whole note object.
        /// </summary>
        [JsonPropertyName("note")]
        public NoteData Note { get; set; }

        /// <summary>
        /// Each entry pairs an attachment link with the file record it points at; this stays null,
        /// not empty, when the key is missing.
        /// </summary>
        [JsonPropertyName("fileAttachments")]
        public List<FileAttachmentEntry> FileAttachments { get; set; }

        /// <summary>
        /// Tags come back here as plain strings, unlike the TagData object in AddTagReturn.
        /// </summary>
        [JsonPropertyName("tags")]
        public List<string> Tags { get; set; }

        public class NoteData
        {
            [JsonPropertyName("noteID")]
            public string NoteID { get; set; }

            [JsonPropertyName("createdByUserID")]
            public string CreatedByUserID { get; set; }

            [JsonPropertyName("modifiedByUserID")]
            public string ModifiedByUserID { get; set; }

            [JsonPropertyName("objectTypeID")]
            public string ObjectTypeID { get; set; }

            [JsonPropertyName("objectID")]
            public string ObjectID { get; set; }

            [JsonPropertyName("roleTypeID")]
            public string RoleTypeID { get; set; }

            [JsonPropertyName("note")]
            public string Note { get; set; }

            /// <summary>
            /// Held as one string, exactly as received, not as a list; any splitting is left to the
            /// reader.
            /// </summary>
            [JsonPropertyName("mentionedUsers")]
            public string MentionedUsers { get; set; }

            /// <summary>
            /// This flag is kept as text, so callers compare or parse the string instead of reading
            /// a bool.
            /// </summary>
            [JsonPropertyName("isPinned")]
            public string IsPinned { get; set; }

            [JsonPropertyName("dateTimeCreated")]
            public string DateTimeCreated { get; set; }

            [JsonPropertyName("dateTimeModified")]
            public string DateTimeModified { get; set; }

            [JsonPropertyName("isSharedWithOwner")]
            public string IsSharedWithOwner { get; set; }

            [JsonPropertyName("isSharedWithTenant")]
            public string IsSharedWithTenant { get; set; }

            [JsonPropertyName("isSharedWithVendor")]
            public string IsSharedWithVendor { get; set; }

            [JsonPropertyName("datePosted")]
            public string DatePosted { get; set; }

            [JsonPropertyName("noteRaw")]
            public string NoteRaw { get; set; }
        }

        /// <summary>
        /// Both halves carry a fileID, which is how an attachment record can be matched to its
        /// file.
        /// </summary>
        public class FileAttachmentEntry
        {
            [JsonPropertyName("fileAttachment")]
            public FileAttachmentData FileAttachment { get; set; }

            [JsonPropertyName("file")]
            public FileData File { get; set; }
        }

        public class FileAttachmentData
        {
            [JsonPropertyName("fileAttachmentID")]
            public string FileAttachmentID { get; set; }

            [JsonPropertyName("fileID")]
            public string FileID { get; set; }

            [JsonPropertyName("objectTypeID")]
            public string ObjectTypeID { get; set; }

            [JsonPropertyName("objectID")]
            public string ObjectID { get; set; }

            [JsonPropertyName("isSharedWithOwner")]
            public string IsSharedWithOwner { get; set; }

            [JsonPropertyName("isSharedWithTenant")]
            public string IsSharedWithTenant { get; set; }

            [JsonPropertyName("isSharedWithVendor")]
            public string IsSharedWithVendor { get; set; }

            [JsonPropertyName("isSharedWithApplicant")]
            public string IsSharedWithApplicant { get; set; }

            [JsonPropertyName("pathID")]
            public string PathID { get; set; }

            [JsonPropertyName("portalTypeID")]
            public string PortalTypeID { get; set; }

            [JsonPropertyName("contactID")]
            public string ContactID { get; set; }

            [JsonPropertyName("subObjectTypeID")]
            public string SubObjectTypeID { get; set; }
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

            /// <summary>
            /// The size arrives as a string and must be parsed before any arithmetic.
            /// </summary>
            [JsonPropertyName("fileSize")]
            public string FileSize { get; set; }

            [JsonPropertyName("userID")]
            public string UserID { get; set; }

            [JsonPropertyName("isImage")]
            public string IsImage { get; set; }

            [JsonPropertyName("previewFileName")]
            public string PreviewFileName { get; set; }

            [JsonPropertyName("dateTimeCreated")]
            public string DateTimeCreated { get; set; }
        }
    }
}
