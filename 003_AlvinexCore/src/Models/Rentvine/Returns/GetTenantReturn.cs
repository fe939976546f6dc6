/*
 * Describes the JSON body of a single-tenant lookup so that System.Text.Json can bind it into
 * typed objects. The root holds one full contact record and a list of lease entries. Each entry
 * groups five sibling objects: the tenant-to-lease link, a short contact, the lease, the property
 * and the unit. No logic runs here: the serializer fills the public setters, and callers read the
 * properties afterwards. Every member is nullable, so a key that is missing or sent as null leaves
 * the property null, and callers must check each level before dereferencing it.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns
{
    /// <summary>
    /// Root of the response; it relies on the implicit public parameterless constructor and public
    /// setters for the serializer to fill it.
    /// </summary>
    public class GetTenantReturn
    {
        [JsonPropertyName("contact")]
        public ContactData? Contact { get; set; }

        /// <summary>
        /// Null when the key is absent, but an empty JSON array gives an empty list, so loops must
        /// handle both cases; for example, Leases?.Count ?? 0 yields zero for either.
        /// </summary>
        [JsonPropertyName("leases")]
        public List<LeaseListEntry>? Leases { get; set; }

        /// <summary>
        /// Full contact record for the tenant. Almost every field, including flags, amounts, counts
        /// and dates, is typed string. Under default serializer options each must therefore arrive
        /// as a JSON string or null, and a raw JSON number or boolean in one of these keys makes
        /// deserialization throw.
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
            /// Dates stay as raw text with no format enforced, so parsing and time-zone handling
            /// fall to the reader.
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

            /// <summary>
            /// Like every other field, this is kept as a string. The class does no masking or
            /// validation, so whatever the response contains is stored as is.
            /// </summary>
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
            /// Percent and amount values are text, not decimal, so arithmetic needs a parse step.
            /// Culture affects how a dot is read, and parsing "5.00" with
            /// CultureInfo.InvariantCulture gives 5.00m in every locale.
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
            /// Flags like this are strings rather than bool, so tests compare text, and the
            /// spelling the service sends decides the result. bool.Parse accepts only "true" or
            /// "false" in any letter case and throws on a value such as "1".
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
            /// This is the one non-string field in the class. An int? needs a JSON number or null,
            /// so a quoted value such as "1" fails under default options. The list-style contact
            /// type maps the same key to string, so copying between the two needs a conversion.
            /// </summary>
            [JsonPropertyName("hasTaxIdentifier")]
            public int? HasTaxIdentifier { get; set; }
        }

        /// <summary>
        /// One lease the tenant belongs to. Its five parts arrive side by side rather than nested
        /// inside each other, and any of them can be null independently of the rest.
        /// </summary>
        public class LeaseListEntry
        {
            [JsonPropertyName("leaseTenant")]
            public LeaseTenantData? LeaseTenant { get; set; }

            [JsonPropertyName("contact")]
            public LeaseContactData? Contact { get; set; }

            [JsonPropertyName("lease")]
            public LeaseData? Lease { get; set; }

            [JsonPropertyName("property")]
            public PropertyData? Property { get; set; }

            [JsonPropertyName("unit")]
            public UnitData? Unit { get; set; }
        }

        /// <summary>
        /// Links a contact to a lease. Its contactID and leaseID use the same key names as
        /// ContactData.ContactID and LeaseData.LeaseID, so a caller can compare them to the root
        /// contact or to the lease in the same entry.
        /// </summary>
        public class LeaseTenantData
        {
            [JsonPropertyName("leaseTenantID")]
            public string? LeaseTenantID { get; set; }

            [JsonPropertyName("leaseID")]
            public string? LeaseID { get; set; }

            [JsonPropertyName("contactID")]
            public string? ContactID { get; set; }

            /// <summary>
            /// IsPrimary and IsActive are string flags, so picking the primary tenant or filtering
            /// out inactive ones is a text comparison the caller makes.
            /// </summary>
            [JsonPropertyName("isPrimary")]
            public string? IsPrimary { get; set; }

            [JsonPropertyName("isActive")]
            public string? IsActive { get; set; }

            [JsonPropertyName("moveInDate")]
            public string? MoveInDate { get; set; }

            /// <summary>
            /// A missing move-out date comes through as null, not as a default date value.
            /// </summary>
            [JsonPropertyName("moveOutDate")]
            public string? MoveOutDate { get; set; }
        }

        /// <summary>
        /// A trimmed contact with five fields, separate from ContactData, so fields that exist only
        /// on the full record are not available per lease.
        /// </summary>
        public class LeaseContactData
        {
            [JsonPropertyName("contactID")]
            public string? ContactID { get; set; }

            [JsonPropertyName("contactTypeID")]
            public string? ContactTypeID { get; set; }

            [JsonPropertyName("name")]
            public string? Name { get; set; }

            [JsonPropertyName("email")]
            public string? Email { get; set; }

            [JsonPropertyName("phone")]
            public string? Phone { get; set; }
        }

        /// <summary>
        /// PropertyID and UnitID carry the same key names as PropertyData.PropertyID and
        /// UnitData.UnitID within the same entry.
        /// </summary>
        public class LeaseData
        {
            [JsonPropertyName("leaseID")]
            public string? LeaseID { get; set; }

            [JsonPropertyName("propertyID")]
            public string? PropertyID { get; set; }

            [JsonPropertyName("unitID")]
            public string? UnitID { get; set; }

            [JsonPropertyName("startDate")]
            public string? StartDate { get; set; }

            [JsonPropertyName("endDate")]
            public string? EndDate { get; set; }

            /// <summary>
            /// The two status keys are mapped separately, and neither is derived from the other
            /// here.
            /// </summary>
            [JsonPropertyName("primaryLeaseStatusID")]
            public string? PrimaryLeaseStatusID { get; set; }

            [JsonPropertyName("leaseStatusID")]
            public string? LeaseStatusID { get; set; }
        }

        /// <summary>
        /// IsMultiUnit is a string flag. The Unit object in the same entry can be null regardless
        /// of this value.
        /// </summary>
        public class PropertyData
        {
            [JsonPropertyName("propertyID")]
            public string? PropertyID { get; set; }

            [JsonPropertyName("isMultiUnit")]
            public string? IsMultiUnit { get; set; }

            [JsonPropertyName("propertyTypeID")]
            public string? PropertyTypeID { get; set; }

            [JsonPropertyName("name")]
            public string? Name { get; set; }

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
        }

        /// <summary>
        /// Units carry their own address fields apart from the property's. Code that builds a
        /// display address must pick which object to read and handle either one being null.
        /// </summary>
        public class UnitData
        {
            [JsonPropertyName("unitID")]
            public string? UnitID { get; set; }

            [JsonPropertyName("name")]
            public string? Name { get; set; }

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
        }
    }
}
