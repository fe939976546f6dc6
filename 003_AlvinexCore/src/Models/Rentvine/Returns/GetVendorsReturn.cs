/*
 * Models a response object that holds one vendor contact. The contact has a narrower field set
 * than the single-vendor model, plus day counts until insurance expiry. Each attribute string must
 * match its response key, and a missing key leaves its property null. All values are strings,
 * including counts and flags.
 */
namespace Alvinex.Core.Models.Rentvine.Returns;

using System.Text.Json.Serialization;

public class GetVendorsReturn
{
    /// <summary>
    /// This is null when the key is absent; unlike GetVendorReturn, this type has no tax
    /// adjustments.
    /// </summary>
    [JsonPropertyName("contact")]
    public ContactData? Contact { get; set; }

    /// <summary>
    /// This type is separate from GetVendorReturn.ContactData. It adds a property count and
    /// days-until-expiry fields, and it omits the name parts, code, suffix, discount amounts and
    /// several flags.
    /// </summary>
    public class ContactData
    {
        [JsonPropertyName("contactID")]
        public string? ContactID { get; set; }

        [JsonPropertyName("contactTypeID")]
        public string? ContactTypeID { get; set; }

        [JsonPropertyName("vendorTypeID")]
        public string? VendorTypeID { get; set; }

        [JsonPropertyName("name")]
        public string? Name { get; set; }

        [JsonPropertyName("email")]
        public string? Email { get; set; }

        [JsonPropertyName("phone")]
        public string? Phone { get; set; }

        [JsonPropertyName("address")]
        public string? Address { get; set; }

        [JsonPropertyName("address2")]
        public string? Address2 { get; set; }

        [JsonPropertyName("city")]
        public string? City { get; set; }

        [JsonPropertyName("stateID")]
        public string? StateID { get; set; }

        [JsonPropertyName("postalCode")]
        public string? PostalCode { get; set; }

        [JsonPropertyName("countryID")]
        public string? CountryID { get; set; }

        [JsonPropertyName("birthDate")]
        public string? BirthDate { get; set; }

        [JsonPropertyName("defaultBillChargeAccountID")]
        public string? DefaultBillChargeAccountID { get; set; }

        [JsonPropertyName("payeeName")]
        public string? PayeeName { get; set; }

        [JsonPropertyName("taxPayerName")]
        public string? TaxPayerName { get; set; }

        [JsonPropertyName("taxFormTypeID")]
        public string? TaxFormTypeID { get; set; }

        [JsonPropertyName("payoutTypeID")]
        public string? PayoutTypeID { get; set; }

        /// <summary>
        /// As in the single-vendor model, only an ACH details id and a truncated account number are
        /// present.
        /// </summary>
        [JsonPropertyName("achDetailsCiphertextID")]
        public string? AchDetailsCiphertextID { get; set; }

        [JsonPropertyName("achAccountNumberTruncated")]
        public string? AchAccountNumberTruncated { get; set; }

        [JsonPropertyName("achAccountTypeID")]
        public string? AchAccountTypeID { get; set; }

        [JsonPropertyName("holdPayments")]
        public string? HoldPayments { get; set; }

        [JsonPropertyName("liabilityInsuranceName")]
        public string? LiabilityInsuranceName { get; set; }

        [JsonPropertyName("liabilityInsurancePolicyNumber")]
        public string? LiabilityInsurancePolicyNumber { get; set; }

        [JsonPropertyName("liabilityInsuranceExpiresDate")]
        public string? LiabilityInsuranceExpiresDate { get; set; }

        [JsonPropertyName("isBillingSalesTaxEnabled")]
        public string? IsBillingSalesTaxEnabled { get; set; }

        /// <summary>
        /// The days until expiry arrive as text, so parse them to an int before comparing, and
        /// expect null when the key is absent.
        /// </summary>
        [JsonPropertyName("daysUntilLiabilityInsuranceExpires")]
        public string? DaysUntilLiabilityInsuranceExpires { get; set; }

        [JsonPropertyName("workersCompInsuranceName")]
        public string? WorkersCompInsuranceName { get; set; }

        [JsonPropertyName("workersCompInsurancePolicyNumber")]
        public string? WorkersCompInsurancePolicyNumber { get; set; }

        [JsonPropertyName("workersCompInsuranceExpiresDate")]
        public string? WorkersCompInsuranceExpiresDate { get; set; }

        [JsonPropertyName("daysUntilWorkersCompInsuranceExpires")]
        public string? DaysUntilWorkersCompInsuranceExpires { get; set; }

        /// <summary>
        /// A combined insurance expiry date and day count sit beside the per-policy ones; nothing
        /// here derives them from the liability and workers' compensation dates.
        /// </summary>
        [JsonPropertyName("insuranceExpiresDate")]
        public string? InsuranceExpiresDate { get; set; }

        [JsonPropertyName("daysUntilInsuranceExpires")]
        public string? DaysUntilInsuranceExpires { get; set; }

        /// <summary>
        /// Only the percent and the grace days of the discount appear in this model.
        /// </summary>
        [JsonPropertyName("discountPercent")]
        public string? DiscountPercent { get; set; }

        [JsonPropertyName("discountGraceDays")]
        public string? DiscountGraceDays { get; set; }

        /// <summary>
        /// IsActive and the other flags are strings, so test them as text or parse them, not as
        /// bools.
        /// </summary>
        [JsonPropertyName("isActive")]
        public string? IsActive { get; set; }

        [JsonPropertyName("invoiceAutofillTemplateID")]
        public string? InvoiceAutofillTemplateID { get; set; }

        /// <summary>
        /// Timestamps are raw strings in whatever format the response uses.
        /// </summary>
        [JsonPropertyName("dateTimeCreated")]
        public string? DateTimeCreated { get; set; }

        [JsonPropertyName("dateTimeModified")]
        public string? DateTimeModified { get; set; }

        [JsonPropertyName("dateTimeDeactivated")]
        public string? DateTimeDeactivated { get; set; }

        [JsonPropertyName("isInsuranceRequiredForPayment")]
        public string? IsInsuranceRequiredForPayment { get; set; }

        /// <summary>
        /// These identification fields match the ones in GetVendorReturn, and all of them are plain
        /// text.
        /// </summary>
        [JsonPropertyName("identificationTypeID")]
        public string? IdentificationTypeID { get; set; }

        [JsonPropertyName("identificationNumber")]
        public string? IdentificationNumber { get; set; }

        [JsonPropertyName("identificationIssuingLocation")]
        public string? IdentificationIssuingLocation { get; set; }

        [JsonPropertyName("identificationExpirationDate")]
        public string? IdentificationExpirationDate { get; set; }

        [JsonPropertyName("identificationCountryID")]
        public string? IdentificationCountryID { get; set; }

        /// <summary>
        /// This is declared as a string here but as an int in GetVendorReturn, so code that shares
        /// logic between the two models must convert it.
        /// </summary>
        [JsonPropertyName("hasTaxIdentifier")]
        public string? HasTaxIdentifier { get; set; }

        /// <summary>
        /// This count is held as text, so parse it before doing arithmetic.
        /// </summary>
        [JsonPropertyName("propertyCount")]
        public string? PropertyCount { get; set; }
    }
}
