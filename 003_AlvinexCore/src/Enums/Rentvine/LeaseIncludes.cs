namespace Alvinex.Core.Enums.Rentvine
{
    /// <summary>
    /// Represents the available includes for Lease queries in the API.
    /// </summary>
    public enum LeaseIncludes
    {
        /// <summary>
        /// Include application information.
        /// </summary>
        Application,
        /// <summary>
        /// Include renter's insurance file.
        /// </summary>
        RentersInsuranceFile,
        /// <summary>
        /// Include renewals information.
        /// </summary>
        Renewals,
        /// <summary>
        /// Include lease fee transactions.
        /// </summary>
        LeaseFeeTransaction,
        /// <summary>
        /// Include lease fee bill information.
        /// </summary>
        LeaseFeeBill,
        /// <summary>
        /// Include lease fee bill charges.
        /// </summary>
        LeaseFeeBillCharges,
        /// <summary>
        /// Include late fee settings.
        /// </summary>
        LateFeeSetting,
        /// <summary>
        /// Include property information.
        /// </summary>
        Property,
        /// <summary>
        /// Include portfolio information.
        /// </summary>
        Portfolio,
        /// <summary>
        /// Include unit information.
        /// </summary>
        Unit,
        /// <summary>
        /// Include recurring charges.
        /// </summary>
        RecurringCharges,
        /// <summary>
        /// Include lease recurring credits.
        /// </summary>
        LeaseRecurringCredits,
        /// <summary>
        /// Include transactions.
        /// </summary>
        Transactions,
        /// <summary>
        /// Include balances.
        /// </summary>
        Balances,
        /// <summary>
        /// Include occupants.
        /// </summary>
        Occupants,
        /// <summary>
        /// Include pets.
        /// </summary>
        Pets,
        /// <summary>
        /// Include vehicles.
        /// </summary>
        Vehicles,
        /// <summary>
        /// Include emergency contacts.
        /// </summary>
        EmergencyContacts,
        /// <summary>
        /// Include renters insurance request.
        /// </summary>
        RentersInsuranceRequest,
        /// <summary>
        /// Include tenant liability insurance.
        /// </summary>
        TenantLiabilityInsurance,
        /// <summary>
        /// Include posting settings.
        /// </summary>
        PostingSetting,
        /// <summary>
        /// Include operating account.
        /// </summary>
        OperatingAccount,
        /// <summary>
        /// Include move-out contact.
        /// </summary>
        MoveOutContact,
        /// <summary>
        /// Include lease document transactions.
        /// </summary>
        LeaseDocumentTransaction,
        /// <summary>
        /// Include statement settings.
        /// </summary>
        StatementSetting
    }

    /// <summary>
    /// Provides extension methods for <see cref="LeaseIncludes"/>.
    /// </summary>
    public static class LeaseIncludesExtensions
    {
        /// <summary>
        /// Converts a <see cref="LeaseIncludes"/> value to its string representation.
        /// </summary>
        /// <param name="include">The lease include value.</param>
        /// <returns>The string value for the include.</returns>
        /// <exception cref="ArgumentException">Thrown if the include is unknown.</exception>
        public static string ToValue(this LeaseIncludes include)
        {
            // Maps each include to the camel-case name used in API queries. Adding a member
            // without a matching case here compiles but throws ArgumentException when it is used.
            // Spelling must match the API exactly, since an unknown name is not caught here.
            return include switch
            {
                LeaseIncludes.Application => "application",
                LeaseIncludes.RentersInsuranceFile => "rentersInsuranceFile",
                LeaseIncludes.Renewals => "renewals",
                LeaseIncludes.LeaseFeeTransaction => "leaseFeeTransaction",
                LeaseIncludes.LeaseFeeBill => "leaseFeeBill",
                LeaseIncludes.LeaseFeeBillCharges => "leaseFeeBillCharges",
                LeaseIncludes.LateFeeSetting => "lateFeeSetting",
                LeaseIncludes.Property => "property",
                LeaseIncludes.Portfolio => "portfolio",
                LeaseIncludes.Unit => "unit",
                LeaseIncludes.RecurringCharges => "recurringCharges",
                LeaseIncludes.LeaseRecurringCredits => "leaseRecurringCredits",
                LeaseIncludes.Transactions => "transactions",
                LeaseIncludes.Balances => "balances",
                LeaseIncludes.Occupants => "occupants",
                LeaseIncludes.Pets => "pets",
                LeaseIncludes.Vehicles => "vehicles",
                LeaseIncludes.EmergencyContacts => "emergencyContacts",
                LeaseIncludes.RentersInsuranceRequest => "rentersInsuranceRequest",
                LeaseIncludes.TenantLiabilityInsurance => "tenantLiabilityInsurance",
                LeaseIncludes.PostingSetting => "postingSetting",
                LeaseIncludes.OperatingAccount => "operatingAccount",
                LeaseIncludes.MoveOutContact => "moveOutContact",
                LeaseIncludes.LeaseDocumentTransaction => "leaseDocumentTransaction",
                LeaseIncludes.StatementSetting => "statementSetting",
                _ => throw new ArgumentException($"Unknown include: {include}")
            };
        }
    }
}
