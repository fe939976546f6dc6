/*
 * Holds string codes for settings alongside properties that carry setting values, and implements
 * IIxbeTixLocalizedConstants. The two overdraft codes have no matching property in this class.
 */
namespace Alvinex.Core.Models.RentManager;

using Alvinex.Core.Models.Settings;

public class RentManagerLocalizedConstants: IIxbeTixLocalizedConstants
{
    public const string ConstantCodePropertyManagementCompanyPropertyID = "ManagementCompanyProperty";

    public const string ConstantCodePropertyManagementCompanyVendorID = "ManagementCompanyVendor";

    public const string ConstantCodeBalanceWhereOwnerOverdraftOccurs = "BalanceWhereOwnerOverdraftOccurs";

    /// <summary>
    /// The value's casing differs from the constant's name, so copy the value and not the name.
    /// Because the field is const, its value is compiled into every caller, and those callers must
    /// be rebuilt if the value changes.
    /// </summary>
    public const string ConstantCodeOwnerOverdraftOwnershipLevel = "OwnerOverDraftOwnerShipLevel";

    public const string ConstantCodeDefaultBillTermID = "DefaultBillTerms";

    public const string ConstantCodeRequireCategoryForHistoryNotes = "RequireCategoryForHistoryNotes";

    public int PropertyManagementCompanyPropertyID { get; set; }

    public int PropertyManagementCompanyVendorID { get; set; }

    public int DefaultBillTermID { get; set; }

    public bool RequireCategoryForHistoryNotes { get; set; }

    public string? AlvinexVendorPaymentMethod { get; set;  }
}
