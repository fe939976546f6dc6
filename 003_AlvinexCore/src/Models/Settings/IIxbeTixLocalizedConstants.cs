/*
 * A second, smaller set of settable IDs and one flag, loaded by its own service.
 */
namespace Alvinex.Core.Models.Settings
{
    public interface IIxbeTixLocalizedConstants
    {
        int PropertyManagementCompanyPropertyID { get; set; }
        int PropertyManagementCompanyVendorID { get; set; }
        int DefaultBillTermID { get; set; }
        bool RequireCategoryForHistoryNotes { get; set; }
    }
}
