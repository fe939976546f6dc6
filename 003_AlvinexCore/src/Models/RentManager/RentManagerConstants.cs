/*
 * Holds the shared string "NotSet" used for an enumeration with no value.
 */
namespace Alvinex.Core.Models.RentManager;

public class RentManagerConstants
{
    public const string EnumerationNotSetValue = "NotSet";
}
