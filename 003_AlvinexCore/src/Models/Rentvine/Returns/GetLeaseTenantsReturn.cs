/*
 * Maps one lease-tenant record from the Rentvine API's JSON into two nested parts, the tenant's
 * link to a lease and the contact behind it, using System.Text.Json attribute names. Nearly every
 * value is kept as the raw string the service sends, so callers must parse flags, IDs and dates
 * themselves. Only the three portal fields are nullable integers, and nothing here validates or
 * converts data.
 */
using System.Text.Json.Serialization;

namespace Alvinex.Core.Models.Rentvine.Returns
{
    public class GetLeaseTenantsReturn
    {
        [JsonPropertyName("leaseTenant")]
        public LeaseTenantData LeaseTenant { get; set; }

        [JsonPropertyName("contact")]
        public ContactData Contact { get; set; }

        /// <summary>
        /// Tenant's place on a lease; ContactID shares its JSON key with ContactData.ContactID,
        /// which lets a caller pair this block with the Contact beside it.
        /// </summary>
        public class LeaseTenantData
        {
            [JsonPropertyName("leaseTenantID")]
            public string LeaseTenantID { get; set; }

            [JsonPropertyName("leaseID")]
            public string LeaseID { get; set; }

            [JsonPropertyName("contactID")]
            public string ContactID { get; set; }

            /// <summary>
            /// The flag is text, so callers compare strings. A JSON true or bare number in this
            /// slot makes System.Text.Json throw unless a converter handles it; the same holds for
            /// the other flags here.
            /// </summary>
            [JsonPropertyName("isPrimary")]
            public string IsPrimary { get; set; }

            [JsonPropertyName("isCosigner")]
            public string IsCosigner { get; set; }

            [JsonPropertyName("isActive")]
            public string IsActive { get; set; }

            [JsonPropertyName("moveInDate")]
            public string MoveInDate { get; set; }

            /// <summary>
            /// Null when the key is missing or JSON null; no date parsing is done.
            /// </summary>
            [JsonPropertyName("moveOutDate")]
            public string MoveOutDate { get; set; }

            [JsonPropertyName("leaseTenantCashCardID")]
            public string LeaseTenantCashCardID { get; set; }
        }

        public class ContactData
        {
            [JsonPropertyName("contactID")]
            public string ContactID { get; set; }

            [JsonPropertyName("contactTypeID")]
            public string ContactTypeID { get; set; }

            [JsonPropertyName("name")]
            public string Name { get; set; }

            [JsonPropertyName("email")]
            public string Email { get; set; }

            [JsonPropertyName("phone")]
            public string Phone { get; set; }

            [JsonPropertyName("birthDate")]
            public string BirthDate { get; set; }

            [JsonPropertyName("applicantID")]
            public string ApplicantID { get; set; }

            [JsonPropertyName("identificationTypeID")]
            public string IdentificationTypeID { get; set; }

            [JsonPropertyName("identificationNumber")]
            public string IdentificationNumber { get; set; }

            [JsonPropertyName("identificationIssuingLocation")]
            public string IdentificationIssuingLocation { get; set; }

            [JsonPropertyName("identificationExpirationDate")]
            public string IdentificationExpirationDate { get; set; }

            [JsonPropertyName("identificationCountryID")]
            public string IdentificationCountryID { get; set; }

            [JsonPropertyName("taxIdentifierTruncated")]
            public string TaxIdentifierTruncated { get; set; }

            /// <summary>
            /// Null when the key is absent or JSON null. A quoted value such as "1" fails to read
            /// unless the serializer options allow numbers from strings.
            /// </summary>
            [JsonPropertyName("hasPortalAccess")]
            public int? HasPortalAccess { get; set; }

            [JsonPropertyName("hasPortalInvitation")]
            public int? HasPortalInvitation { get; set; }

            [JsonPropertyName("invitationDateTimeCreated")]
            public string InvitationDateTimeCreated { get; set; }

            [JsonPropertyName("hasApplicantUser")]
            public int? HasApplicantUser { get; set; }
        }
    }
}
