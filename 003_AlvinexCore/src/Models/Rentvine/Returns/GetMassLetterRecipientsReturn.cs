/*
 * Read with System.Text.Json, whose JsonPropertyName attributes tie each property to its
 * camel-case JSON key; the letter reuses the LetterData shape of GetLettersReturn.
 */
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns
{
    /// <summary>
    /// One recipient of a bulk letter: the letter made for it and the contact it goes to.
    /// </summary>
    public class GetMassLetterRecipientsReturn
    {
        /// <summary>
        /// The properties have no defaults, so a reply without a letter or contact key leaves that
        /// property null.
        /// </summary>
        [JsonPropertyName("letter")]
        public GetLettersReturn.LetterData Letter { get; set; }

        [JsonPropertyName("contact")]
        public ContactData Contact { get; set; }

        /// <summary>
        /// Holds only the contact's name and one flat postal address; unlike
        /// GetContactAddressesReturn it has no address id or primary flag.
        /// </summary>
        public class ContactData
        {
            [JsonPropertyName("contactID")]
            public string ContactID { get; set; }

            [JsonPropertyName("name")]
            public string Name { get; set; }

            [JsonPropertyName("address")]
            public string Address { get; set; }

            [JsonPropertyName("address2")]
            public string Address2 { get; set; }

            [JsonPropertyName("city")]
            public string City { get; set; }

            [JsonPropertyName("stateID")]
            public string StateID { get; set; }

            [JsonPropertyName("postalCode")]
            public string PostalCode { get; set; }
        }
    }
}
