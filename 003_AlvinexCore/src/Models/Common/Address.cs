using Newtonsoft.Json;

namespace Alvinex.Core.Models.Common
{
    public class Address
    {
        public int AddressID { get; set; }
        public int AddressTypeID { get; set; }
        public string Street { get; set; } = string.Empty;
        public string City { get; set; } = string.Empty;
        public string State { get; set; } = string.Empty;
        public string PostalCode { get; set; } = string.Empty;
        public bool IsPrimary { get; set; }

        /// <summary>
        /// The whole address formatted as one text, the API's "Address" field.
        /// </summary>
        [JsonProperty("Address")]
        public string Fmt_Address { get; set; } = string.Empty;
    }
}
