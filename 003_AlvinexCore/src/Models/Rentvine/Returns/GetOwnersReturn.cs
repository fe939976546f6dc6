/*
 * Describes one owner list element for System.Text.Json: a wrapper with a single "contact" key and
 * a flat contact record under it. The record overlaps the single-owner contact model but is its
 * own type. It drops keys such as code and the split name parts, and adds keys such as
 * daysUntilLiabilityInsuranceExpires and propertyCount. Every scalar, HasTaxIdentifier included,
 * is string?, so absent keys stay null and any number must be parsed by the caller.
 */
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns;

/// <summary>
/// Holds only the contact object. Unlike GetOwnerReturn there is no portfolios list, so portfolio
/// data cannot be read from this shape.
/// </summary>
public class GetOwnersReturn
{
    [JsonPropertyName("contact")]
    public ContactData? Contact { get; set; }

    /// <summary>
    /// Distinct from GetOwnerReturn.ContactData despite the shared name, and the two carry
    /// different key sets, so converting between them means copying field by field.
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
        /// The days-until values are text taken from the payload, not computed here from the
        /// matching ExpiresDate property, so they only reflect whatever the source sent.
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
        /// A combined expiry kept beside the liability and workers' comp dates. This class does not
        /// derive it from them.
        /// </summary>
        [JsonPropertyName("insuranceExpiresDate")]
        public string? InsuranceExpiresDate { get; set; }

        [JsonPropertyName("daysUntilInsuranceExpires")]
        public string? DaysUntilInsuranceExpires { get; set; }

        [JsonPropertyName("discountPercent")]
        public string? DiscountPercent { get; set; }

        [JsonPropertyName("discountGraceDays")]
        public string? DiscountGraceDays { get; set; }

        /// <summary>
        /// This is a text flag like the others, compared as a string unless the caller parses it.
        /// </summary>
        [JsonPropertyName("isActive")]
        public string? IsActive { get; set; }

        [JsonPropertyName("invoiceAutofillTemplateID")]
        public string? InvoiceAutofillTemplateID { get; set; }

        [JsonPropertyName("dateTimeCreated")]
        public string? DateTimeCreated { get; set; }

        [JsonPropertyName("dateTimeModified")]
        public string? DateTimeModified { get; set; }

        [JsonPropertyName("dateTimeDeactivated")]
        public string? DateTimeDeactivated { get; set; }

        [JsonPropertyName("isInsuranceRequiredForPayment")]
        public string? IsInsuranceRequiredForPayment { get; set; }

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
        /// This is string? here but int? in GetOwnerReturn.ContactData, so the token must be a JSON
        /// string or null for this model and a JSON number or null for the other.
        /// </summary>
        [JsonPropertyName("hasTaxIdentifier")]
        public string? HasTaxIdentifier { get; set; }

        /// <summary>
        /// A count held as text that must be parsed before comparing or summing. For example, "3"
        /// must become 3.
        /// </summary>
        [JsonPropertyName("propertyCount")]
        public string? PropertyCount { get; set; }
    }
}
