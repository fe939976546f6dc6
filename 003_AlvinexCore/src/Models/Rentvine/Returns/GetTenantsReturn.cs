/*
 * Binds one item of a multi-tenant listing with System.Text.Json: a wrapper around a single
 * contact object, with no lease data. Each property maps a camelCase JSON key through
 * JsonPropertyName and is nullable, so absent keys leave nulls. Every field, even counts, day
 * totals and flags, is typed string, so under default options each must arrive as a JSON string or
 * null.
 */
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns
{
    /// <summary>
    /// Unlike the single-tenant type, this wrapper has no leases key, so lease details for a listed
    /// tenant cannot be read through this object.
    /// </summary>
    public class GetTenantsReturn
    {
        [JsonPropertyName("contact")]
        public ContactData? Contact { get; set; }

        /// <summary>
        /// This nested type is distinct from GetTenantReturn.ContactData despite the shared name,
        /// and each has fields the other lacks. This one adds the day counters and propertyCount,
        /// while the other adds name parts and import data. Converting between them therefore means
        /// copying the shared fields by hand.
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
            /// Day counts are text, so comparisons need a parse; for example, int.Parse("30") gives
            /// 30. When the value is null there is nothing to parse, and int.Parse throws on null,
            /// so callers check first or use int.TryParse.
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
            /// A combined insurance expiry date and its day count sit beside the per-policy ones.
            /// This class stores each value as received and does not compute one from the others.
            /// </summary>
            [JsonPropertyName("insuranceExpiresDate")]
            public string? InsuranceExpiresDate { get; set; }

            [JsonPropertyName("daysUntilInsuranceExpires")]
            public string? DaysUntilInsuranceExpires { get; set; }

            [JsonPropertyName("discountPercent")]
            public string? DiscountPercent { get; set; }

            [JsonPropertyName("discountGraceDays")]
            public string? DiscountGraceDays { get; set; }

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
            /// This key is mapped as string here, while GetTenantReturn.ContactData maps it to
            /// int?. The two types therefore read the same JSON value differently, and a JSON
            /// number in this key would fail here under default options.
            /// </summary>
            [JsonPropertyName("hasTaxIdentifier")]
            public string? HasTaxIdentifier { get; set; }

            /// <summary>
            /// The count is text, so numeric sorting or comparison needs parsing first; compared as
            /// strings, "10" orders before "9".
            /// </summary>
            [JsonPropertyName("propertyCount")]
            public string? PropertyCount { get; set; }
        }
    }
}
