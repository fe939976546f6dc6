/*
 * Models the JSON returned for a single vendor: one contact record and its list of tax
 * adjustments. System.Text.Json binds each property to the key named in its attribute, so the
 * attribute strings, not the C# names, must match the response. Nearly every value is held as a
 * string, including ids, flags, amounts and dates, so callers must parse them before computing
 * with them. Any key missing from the response leaves its property null.
 */
namespace Alvinex.Core.Models.Rentvine.Returns;

using System.Text.Json.Serialization;

public class GetVendorReturn
{
    [JsonPropertyName("contact")]
    public ContactData? Contact { get; set; }

    /// <summary>
    /// This is null when the response has no taxAdjustments key; an empty JSON array gives an empty
    /// list instead.
    /// </summary>
    [JsonPropertyName("taxAdjustments")]
    public List<TaxAdjustment>? TaxAdjustments { get; set; }

    /// <summary>
    /// This type is separate from GetVendorsReturn.ContactData even though the names match. That
    /// type has fewer fields plus day-count fields, so moving data between the two needs an
    /// explicit mapping.
    /// </summary>
    public class ContactData
    {
        /// <summary>
        /// Ids arrive as strings, so compare them as text or parse them first, because a numeric
        /// comparison needs a conversion.
        /// </summary>
        [JsonPropertyName("contactID")]
        public string? ContactID { get; set; }

        [JsonPropertyName("contactTypeID")]
        public string? ContactTypeID { get; set; }

        [JsonPropertyName("vendorTypeID")]
        public string? VendorTypeID { get; set; }

        [JsonPropertyName("code")]
        public string? Code { get; set; }

        [JsonPropertyName("name")]
        public string? Name { get; set; }

        /// <summary>
        /// The name parts are kept apart from Name, and nothing here combines them.
        /// </summary>
        [JsonPropertyName("firstName")]
        public string? FirstName { get; set; }

        [JsonPropertyName("middleName")]
        public string? MiddleName { get; set; }

        [JsonPropertyName("lastName")]
        public string? LastName { get; set; }

        [JsonPropertyName("suffix")]
        public string? Suffix { get; set; }

        [JsonPropertyName("email")]
        public string? Email { get; set; }

        [JsonPropertyName("phone")]
        public string? Phone { get; set; }

        [JsonPropertyName("countryID")]
        public string? CountryID { get; set; }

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

        /// <summary>
        /// Dates and times in this class are raw text in whatever format the response sends, and
        /// they must be parsed before they are compared.
        /// </summary>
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

        /// <summary>
        /// The five identification fields travel together, and all of them are plain text.
        /// </summary>
        [JsonPropertyName("identificationTypeID")]
        public string? IdentificationTypeID { get; set; }

        [JsonPropertyName("identificationNumber")]
        public string? IdentificationNumber { get; set; }

        [JsonPropertyName("identificationCountryID")]
        public string? IdentificationCountryID { get; set; }

        [JsonPropertyName("identificationIssuingLocation")]
        public string? IdentificationIssuingLocation { get; set; }

        [JsonPropertyName("identificationExpirationDate")]
        public string? IdentificationExpirationDate { get; set; }

        [JsonPropertyName("payoutTypeID")]
        public string? PayoutTypeID { get; set; }

        [JsonPropertyName("otherPayoutTypeID")]
        public string? OtherPayoutTypeID { get; set; }

        /// <summary>
        /// Only an id for the ACH details and a truncated account number appear here; no full
        /// account number is part of this model.
        /// </summary>
        [JsonPropertyName("achDetailsCiphertextID")]
        public string? AchDetailsCiphertextID { get; set; }

        [JsonPropertyName("achAccountNumberTruncated")]
        public string? AchAccountNumberTruncated { get; set; }

        [JsonPropertyName("achAccountTypeID")]
        public string? AchAccountTypeID { get; set; }

        /// <summary>
        /// Flag values such as this one are strings, so a check must compare text or parse to bool
        /// rather than test a bool directly.
        /// </summary>
        [JsonPropertyName("achIsCorporateAccount")]
        public string? AchIsCorporateAccount { get; set; }

        [JsonPropertyName("holdPayments")]
        public string? HoldPayments { get; set; }

        /// <summary>
        /// The insurance name, policy number and expiry date come in parallel sets, one for
        /// liability cover and one for workers' compensation cover.
        /// </summary>
        [JsonPropertyName("liabilityInsuranceName")]
        public string? LiabilityInsuranceName { get; set; }

        [JsonPropertyName("liabilityInsurancePolicyNumber")]
        public string? LsiabilityInsurancePolicyNumber { get; set; }

        [JsonPropertyName("liabilityInsuranceExpiresDate")]
        public string? LiabilityInsuranceExpiresDate { get; set; }

        [JsonPropertyName("workersCompInsuranceName")]
        public string? WorkersCompInsuranceName { get; set; }

        [JsonPropertyName("workersCompInsurancePolicyNumber")]
        public string? WorkersCompInsurancePolicyNumber { get; set; }

        [JsonPropertyName("workersCompInsuranceExpiresDate")]
        public string? WorkersCompInsuranceExpiresDate { get; set; }

        /// <summary>
        /// The discount percent, amount, minimum, maximum and grace days are all strings, so
        /// convert them with a culture-invariant parse before doing arithmetic.
        /// </summary>
        [JsonPropertyName("discountPercent")]
        public string? DiscountPercent { get; set; }

        [JsonPropertyName("discountAmount")]
        public string? DiscountAmount { get; set; }

        [JsonPropertyName("discountAmountMin")]
        public string? DiscountAmountMin { get; set; }

        [JsonPropertyName("discountAmountMax")]
        public string? DiscountAmountMax { get; set; }

        [JsonPropertyName("discountGraceDays")]
        public string? DiscountGraceDays { get; set; }

        /// <summary>
        /// IsActive is text as well, not a bool.
        /// </summary>
        [JsonPropertyName("isActive")]
        public string? IsActive { get; set; }

        [JsonPropertyName("isInsuranceRequiredForPayment")]
        public string? IsInsuranceRequiredForPayment { get; set; }

        /// <summary>
        /// This count is carried as text, so parse it to an int before using it as a limit.
        /// </summary>
        [JsonPropertyName("maxLineItemsOnPayment")]
        public string? MaxLineItemsOnPayment { get; set; }

        [JsonPropertyName("preventConsolidatedPayments")]
        public string? PreventConsolidatedPayments { get; set; }

        [JsonPropertyName("isFromImport")]
        public string? IsFromImport { get; set; }

        [JsonPropertyName("importSourceKey")]
        public string? ImportSourceKey { get; set; }

        [JsonPropertyName("websiteUrl")]
        public string? WebsiteUrl { get; set; }

        [JsonPropertyName("applicantID")]
        public string? ApplicantID { get; set; }

        [JsonPropertyName("ownerPortalNameOverride")]
        public string? OwnerPortalNameOverride { get; set; }

        [JsonPropertyName("isBillApprovalExempt")]
        public string? IsBillApprovalExempt { get; set; }

        [JsonPropertyName("isBillingSalesTaxEnabled")]
        public string? IsBillingSalesTaxEnabled { get; set; }

        [JsonPropertyName("isQuickbooksExportEnabled")]
        public string? IsQuickbooksExportEnabled { get; set; }

        [JsonPropertyName("quickbooksCustomerName")]
        public string? QuickbooksCustomerName { get; set; }

        [JsonPropertyName("invoiceAutofillTemplateID")]
        public string? InvoiceAutofillTemplateID { get; set; }

        [JsonPropertyName("dateTimeCreated")]
        public string? DateTimeCreated { get; set; }

        [JsonPropertyName("dateTimeModified")]
        public string? DateTimeModified { get; set; }

        [JsonPropertyName("dateTimeDeactivated")]
        public string? DateTimeDeactivated { get; set; }

        [JsonPropertyName("contactType")]
        public string? ContactType { get; set; }

        /// <summary>
        /// This is the only ContactData property typed as a nullable int rather than a string;
        /// GetVendorsReturn declares the same key as a string.
        /// </summary>
        [JsonPropertyName("hasTaxIdentifier")]
        public int? HasTaxIdentifier { get; set; }
    }

    /// <summary>
    /// Holds one tax adjustment entry, and ContactID carries the contact's id. Amount and
    /// DatePosted are text, so they must be parsed before summing or sorting.
    /// </summary>
    public class TaxAdjustment
    {
        [JsonPropertyName("taxAdjustmentID")]
        public string? TaxAdjustmentID { get; set; }

        [JsonPropertyName("contactID")]
        public string? ContactID { get; set; }

        [JsonPropertyName("amount")]
        public string? Amount { get; set; }

        [JsonPropertyName("description")]
        public string? Description { get; set; }

        [JsonPropertyName("datePosted")]
        public string? DatePosted { get; set; }
    }
}
