/*
 * Object-type numbers used for files: Contact is 3 and Lease is 4.
 */
namespace Alvinex.Core.Enums.Rentvine
{
    public enum FileObjectTypeID
    {
        Contact = 3,
        Lease = 4
    }
}
