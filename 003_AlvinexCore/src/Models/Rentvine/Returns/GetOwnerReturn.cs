/*
 * Gives System.Text.Json a shape to read one owner record into: a contact object plus a list of
 * portfolio entries, each pairing an ownership row with the portfolio it points at. No logic runs
 * here. The deserializer creates each class through its implicit parameterless constructor and
 * fills the public setters by the key named in each JsonPropertyName attribute, so a key missing
 * from the payload leaves its property null. Nearly every value, including flags, amounts,
 * percentages and dates, is declared string?, which leaves all parsing and validation to whoever
 * reads these objects.
 */
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns;

/// <summary>
/// Root of the owner payload. Contact and Portfolios come from independent top-level keys, so
/// either can be present while the other is null.
/// </summary>
public class GetOwnerReturn
{
    /// <summary>
    /// Its type is GetOwnerReturn.ContactData, a separate class from GetOwnersReturn.ContactData
    /// despite the shared simple name, so a value of one cannot be assigned to the other.
    /// </summary>
    [JsonPropertyName("contact")]
    public ContactData? Contact { get; set; }

    /// <summary>
    /// This is null when "portfolios" is absent or JSON null, and an empty list when the payload
    /// sends [], so code walking it must handle both before iterating.
    /// </summary>
    [JsonPropertyName("portfolios")]
    public List<PortfolioListEntry>? Portfolios { get; set; }

    /// <summary>
    /// Flat contact record. Every field except HasTaxIdentifier is string?, so under default
    /// deserializer settings each of those keys must carry a JSON string or null, and a number or
    /// true/false token there makes deserialization throw. Values such as IsActive or
    /// DiscountPercent therefore arrive as text for the caller to parse.
    /// </summary>
    public class ContactData
    {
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
        /// FirstName, MiddleName, LastName and Suffix are bound separately from the combined Name,
        /// and nothing here builds one from the others or checks that they agree.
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
        /// Dates and timestamps in this class stay raw strings with no format check, so converting
        /// them is up to the consumer.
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

        [JsonPropertyName("achDetailsCiphertextID")]
        public string? AchDetailsCiphertextID { get; set; }

        [JsonPropertyName("achAccountNumberTruncated")]
        public string? AchAccountNumberTruncated { get; set; }

        [JsonPropertyName("achAccountTypeID")]
        public string? AchAccountTypeID { get; set; }

        [JsonPropertyName("achIsCorporateAccount")]
        public string? AchIsCorporateAccount { get; set; }

        [JsonPropertyName("holdPayments")]
        public string? HoldPayments { get; set; }

        [JsonPropertyName("liabilityInsuranceName")]
        public string? LiabilityInsuranceName { get; set; }

        [JsonPropertyName("liabilityInsurancePolicyNumber")]
        public string? LiabilityInsurancePolicyNumber { get; set; }

        [JsonPropertyName("liabilityInsuranceExpiresDate")]
        public string? LiabilityInsuranceExpiresDate { get; set; }

        [JsonPropertyName("workersCompInsuranceName")]
        public string? WorkersCompInsuranceName { get; set; }

        [JsonPropertyName("workersCompInsurancePolicyNumber")]
        public string? WorkersCompInsurancePolicyNumber { get; set; }

        [JsonPropertyName("workersCompInsuranceExpiresDate")]
        public string? WorkersCompInsuranceExpiresDate { get; set; }

        /// <summary>
        /// The discount values are four unrelated strings. Nothing here relates DiscountAmountMin
        /// to DiscountAmountMax or checks either against DiscountAmount.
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
        /// This is a text flag, not a bool, so any test on it must match the exact text form the
        /// payload uses, since no conversion happens here.
        /// </summary>
        [JsonPropertyName("isActive")]
        public string? IsActive { get; set; }

        [JsonPropertyName("isInsuranceRequiredForPayment")]
        public string? IsInsuranceRequiredForPayment { get; set; }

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
        /// The only non-string scalar in the class, typed int?, so this key must come as a JSON
        /// number or null. GetOwnersReturn.ContactData declares the same key as string? and needs a
        /// JSON string there instead.
        /// </summary>
        [JsonPropertyName("hasTaxIdentifier")]
        public int? HasTaxIdentifier { get; set; }
    }

    /// <summary>
    /// One element of the "portfolios" array, wrapping an ownership row under "owner" and the
    /// portfolio under "portfolio". Either side can be null independently of the other.
    /// </summary>
    public class PortfolioListEntry
    {
        [JsonPropertyName("owner")]
        public OwnerData? Owner { get; set; }

        [JsonPropertyName("portfolio")]
        public PortfolioData? Portfolio { get; set; }
    }

    /// <summary>
    /// Ownership link row that repeats portfolioID and contactID as plain strings. Nothing in this
    /// model checks that they match the nested Portfolio or the top-level Contact.
    /// </summary>
    public class OwnerData
    {
        [JsonPropertyName("portfolioOwnerID")]
        public string? PortfolioOwnerID { get; set; }

        [JsonPropertyName("portfolioID")]
        public string? PortfolioID { get; set; }

        [JsonPropertyName("contactID")]
        public string? ContactID { get; set; }

        /// <summary>
        /// Percentages are strings with no parse or range check here, so any text the payload sends
        /// passes through unchanged.
        /// </summary>
        [JsonPropertyName("percentOwned")]
        public string? PercentOwned { get; set; }

        [JsonPropertyName("percentDistributed")]
        public string? PercentDistributed { get; set; }

        /// <summary>
        /// These per-portfolio payout fields sit beside the contact-level payout fields in
        /// ContactData. Which set applies is not decided anywhere in this model.
        /// </summary>
        [JsonPropertyName("overrideContactPayoutSettings")]
        public string? OverrideContactPayoutSettings { get; set; }

        [JsonPropertyName("payeeName")]
        public string? PayeeName { get; set; }

        [JsonPropertyName("payoutTypeID")]
        public string? PayoutTypeID { get; set; }

        [JsonPropertyName("achDetailsCiphertextID")]
        public string? AchDetailsCiphertextID { get; set; }

        [JsonPropertyName("achAccountNumberTruncated")]
        public string? AchAccountNumberTruncated { get; set; }

        [JsonPropertyName("achAccountTypeID")]
        public string? AchAccountTypeID { get; set; }

        [JsonPropertyName("achIsCorporateAccount")]
        public string? AchIsCorporateAccount { get; set; }
    }

    /// <summary>
    /// Portfolio settings record, reached only through a PortfolioListEntry rather than from a
    /// top-level key.
    /// </summary>
    public class PortfolioData
    {
        [JsonPropertyName("portfolioID")]
        public string? PortfolioID { get; set; }

        [JsonPropertyName("code")]
        public string? Code { get; set; }

        [JsonPropertyName("name")]
        public string? Name { get; set; }

        /// <summary>
        /// A second nesting level, where each portfolio lists its contacts. It is null when the key
        /// is absent and empty for [].
        /// </summary>
        [JsonPropertyName("contacts")]
        public List<PortfolioContactData>? Contacts { get; set; }

        [JsonPropertyName("postingSettingID")]
        public string? PostingSettingID { get; set; }

        [JsonPropertyName("assignedToUserID")]
        public string? AssignedToUserID { get; set; }

        /// <summary>
        /// Distribution and reserve amounts are text, so arithmetic needs an explicit parse first,
        /// and the minimum and maximum pair is not compared here.
        /// </summary>
        [JsonPropertyName("minimumDistributionAmount")]
        public string? MinimumDistributionAmount { get; set; }

        [JsonPropertyName("maximumDistributionAmount")]
        public string? MaximumDistributionAmount { get; set; }

        [JsonPropertyName("reserveAmount")]
        public string? ReserveAmount { get; set; }

        [JsonPropertyName("additionalReserveAmount")]
        public string? AdditionalReserveAmount { get; set; }

        [JsonPropertyName("additionalReserveDescription")]
        public string? AdditionalReserveDescription { get; set; }

        [JsonPropertyName("overdraftOverrideAmount")]
        public string? OverdraftOverrideAmount { get; set; }

        /// <summary>
        /// The month is kept as a string, so no month range is enforced.
        /// </summary>
        [JsonPropertyName("fiscalYearEndMonth")]
        public string? FiscalYearEndMonth { get; set; }

        [JsonPropertyName("statementSettingID")]
        public string? StatementSettingID { get; set; }

        [JsonPropertyName("sendStatements")]
        public string? SendStatements { get; set; }

        [JsonPropertyName("holdDistributions")]
        public string? HoldDistributions { get; set; }

        [JsonPropertyName("holdDistributionsDescription")]
        public string? HoldDistributionsDescription { get; set; }

        [JsonPropertyName("isActive")]
        public string? IsActive { get; set; }

        [JsonPropertyName("isLiveLedgerEnabled")]
        public string? IsLiveLedgerEnabled { get; set; }

        [JsonPropertyName("isBalanceNoticeDisabled")]
        public string? IsBalanceNoticeDisabled { get; set; }

        [JsonPropertyName("dateTimeCreated")]
        public string? DateTimeCreated { get; set; }

        [JsonPropertyName("dateTimeModified")]
        public string? DateTimeModified { get; set; }

        [JsonPropertyName("dateTimeDeactivated")]
        public string? DateTimeDeactivated { get; set; }

        [JsonPropertyName("isFromImport")]
        public string? IsFromImport { get; set; }

        [JsonPropertyName("importSourceKey")]
        public string? ImportSourceKey { get; set; }

        [JsonPropertyName("isPublicStatementEnabled")]
        public string? IsPublicStatementEnabled { get; set; }

        [JsonPropertyName("dateClosed")]
        public string? DateClosed { get; set; }
    }

    /// <summary>
    /// Slim contact summary inside a portfolio, carrying only an id, the two percentages and a
    /// display name rather than the full ContactData field set. Its percentages are strings, as in
    /// OwnerData.
    /// </summary>
    public class PortfolioContactData
    {
        [JsonPropertyName("contactID")]
        public string? ContactID { get; set; }

        [JsonPropertyName("percentOwned")]
        public string? PercentOwned { get; set; }

        [JsonPropertyName("percentDistributed")]
        public string? PercentDistributed { get; set; }

        [JsonPropertyName("name")]
        public string? Name { get; set; }
    }
}
