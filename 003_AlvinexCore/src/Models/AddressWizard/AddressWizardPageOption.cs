namespace Alvinex.Core.Models.AddressWizard;
/// <summary>
/// Values start at 1, so 0 means no page option chosen.
/// </summary>
public enum AddressWizardPageOption
{
    PageMarker = 1,
    FixedPageNum = 2,
    // The older Address Wizard generator's name for splitting at fixed page numbers.
    SplitFileMerge = FixedPageNum
}
