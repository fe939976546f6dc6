/*
 * Maps a letter template result for System.Text.Json as one wrapper holding the template's text
 * and page layout settings. All values, margins and flags included, are string?, so layout numbers
 * need parsing before use and absent keys stay null.
 */
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns;

public class GetTemplatesReturn
{
    /// <summary>
    /// The C# name Template differs from the JSON key. Renaming the property changes nothing on the
    /// wire, because only the attribute string decides which key is read.
    /// </summary>
    [JsonPropertyName("letterTemplate")]
    public TemplateData? Template { get; set; }

    public class TemplateData
    {
        [JsonPropertyName("letterTemplateID")]
        public string? LetterTemplateID { get; set; }

        [JsonPropertyName("templateObjectTypeID")]
        public string? TemplateObjectTypeID { get; set; }

        [JsonPropertyName("name")]
        public string? Name { get; set; }

        [JsonPropertyName("description")]
        public string? Description { get; set; }

        [JsonPropertyName("body")]
        public string? Body { get; set; }

        /// <summary>
        /// Held as a single string rather than a list or object, so any structure inside it has to
        /// be parsed by the reader.
        /// </summary>
        [JsonPropertyName("inputs")]
        public string? Inputs { get; set; }

        [JsonPropertyName("isActive")]
        public string? IsActive { get; set; }

        /// <summary>
        /// The four margins are text with no unit or range attached by this model.
        /// </summary>
        [JsonPropertyName("marginTop")]
        public string? MarginTop { get; set; }

        [JsonPropertyName("marginLeft")]
        public string? MarginLeft { get; set; }

        [JsonPropertyName("marginBottom")]
        public string? MarginBottom { get; set; }

        [JsonPropertyName("marginRight")]
        public string? MarginRight { get; set; }

        [JsonPropertyName("pageSize")]
        public string? PageSize { get; set; }

        [JsonPropertyName("orientation")]
        public string? Orientation { get; set; }

        [JsonPropertyName("isHeaderActive")]
        public string? IsHeaderActive { get; set; }

        [JsonPropertyName("dateTimeCreated")]
        public string? DateTimeCreated { get; set; }
    }
}
