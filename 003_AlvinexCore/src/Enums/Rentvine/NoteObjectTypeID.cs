/*
 * Object-type numbers for notes, with the same values as ObjectTypeID.
 */
namespace Alvinex.Core.Enums.Rentvine
{
    public enum NoteObjectTypeID
    {
        Vendor = 3,
        Lease = 4,
        Portfolio = 11
    }
}
