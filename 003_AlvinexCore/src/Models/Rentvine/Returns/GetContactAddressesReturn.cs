using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns
{
    /// <summary>
    /// One address of a contact. Like the other replies, ids and flags are kept as the strings
    /// the service sends.
    /// </summary>
    public class GetContactAddressesReturn
    {
        [JsonPropertyName("contactAddressID")]
        public string ContactAddressID { get; set; }

        [JsonPropertyName("contactID")]
        public string ContactID { get; set; }

        [JsonPropertyName("isPrimary")]
        public string IsPrimary { get; set; }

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
