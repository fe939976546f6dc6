/*
 * General object-type numbers: Vendor is 3, Lease is 4 and Portfolio is 11.
 */
namespace Alvinex.Core.Enums.Rentvine
{
    public enum ObjectTypeID
    {
        Vendor = 3,
        Lease = 4,
        Portfolio = 11
    }
}
