/*
 * Values start at 1, so a default zero matches no member.
 */
namespace Alvinex.Core.Models.AddressWizard;
public enum AddressWizardMarkerType
{
    Page = 1,
    Address = 2,
    CostCode = 3,
    ReturnAddress = 4,
}
