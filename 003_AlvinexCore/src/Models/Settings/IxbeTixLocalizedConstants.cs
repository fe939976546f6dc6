namespace Alvinex.Core.Models.Settings;

/// <summary>
/// Represents localized constant settings for IxbeTix, including configurations for property management company details, billing defaults, and service practices.
/// </summary>
public class IxbeTixLocalizedConstants : 
    IIxbeTixLocalizedConstants
{
    /// <summary>
    /// Gets or sets the identifier of the property designated as the management company.
    /// </summary>
    public int PropertyManagementCompanyPropertyID
    {
        get => throw new NotSupportedException();
        set => throw new NotSupportedException();
    }

    /// <summary>
    /// Gets or sets the identifier of the vendor associated with the property management company.
    /// </summary>
    public int PropertyManagementCompanyVendorID
    {
        get => throw new NotSupportedException();
        set => throw new NotSupportedException();
    }

    /// <summary>
    /// Gets or sets the default bill term ID.
    /// </summary>
    public int DefaultBillTermID 
    {
        get => throw new NotSupportedException();
        set => throw new NotSupportedException();

    }

    /// <summary>
    /// Gets or sets the payment method used by the Alvinex vendor.
    /// </summary>
    public string AlvinexVendorPaymentMethod 
    {
        get => throw new NotSupportedException();
        set => throw new NotSupportedException();
    }

    /// <summary>
    /// Gets or sets a value indicating whether a category is required for history notes.
    /// </summary>
    public bool RequireCategoryForHistoryNotes
    {
        get => throw new NotSupportedException();
        set => throw new NotSupportedException();
    }
}
