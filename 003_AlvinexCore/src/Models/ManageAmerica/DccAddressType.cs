/*
 * Holds one address type: a numeric id paired with its display name.
 */
namespace Alvinex.Core.Models.ManageAmerica;

public class DccAddressType
{
    public int AddressTypeId { get; set; }

    public string AddressTypeName { get; set; } = string.Empty;
}
