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
    }
}
