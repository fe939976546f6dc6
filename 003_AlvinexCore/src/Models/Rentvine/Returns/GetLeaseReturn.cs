/*
 * Binds one JSON lease record to plain objects through System.Text.Json. The outer class holds the
 * record's top-level sections, and each section binds to one of the classes nested inside it, so
 * outside code names them as GetLeaseReturn.LeaseData and so on. No member computes, validates or
 * cross-checks anything; every property is a plain auto-property. Most scalars arrive as string,
 * including flags, amounts and dates, so callers parse the values they need. Missing keys leave
 * properties null, and several list element types declare no members, so those lists keep only a
 * count of entries.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;
namespace Alvinex.Core.Models.Rentvine.Returns;
/// <summary>
/// Target type for deserialization. It has only the implicit public parameterless constructor and
/// public setters, which is how System.Text.Json fills it by default. Each property binds only to
/// the exact key given in its JsonPropertyName attribute, and matching is case-sensitive unless the
/// serializer options say otherwise. Keys in the JSON with no matching property are skipped under
/// default options.
/// </summary>
public class GetLeaseReturn
{
    /// <summary>
    /// The "lease" section. If the key is missing or its value is JSON null, Lease stays null.
    /// Default deserialization does not enforce the non-nullable declaration of LeaseData, so
    /// callers should check for null before reading lease fields. The same holds for every
    /// object-typed section below.
    /// </summary>
    [JsonPropertyName("lease")]
    public LeaseData Lease { get; set; }

    [JsonPropertyName("property")]
    public PropertyData Property { get; set; }

    [JsonPropertyName("portfolio")]
    public PortfolioData Portfolio { get; set; }

    [JsonPropertyName("postingSetting")]
    public PostingSettingData PostingSetting { get; set; }

    [JsonPropertyName("operatingAccount")]
    public OperatingAccountData OperatingAccount { get; set; }

    [JsonPropertyName("unit")]
    public UnitData Unit { get; set; }

    /// <summary>
    /// A missing key leaves this list null rather than empty, while a JSON [] gives an empty list.
    /// Calling Count on the null case throws NullReferenceException, so callers that only count
    /// entries still need a null check. The same applies to every list in this class.
    /// </summary>
    [JsonPropertyName("leaseRecurringCredits")]
    public List<LeaseRecurringCreditListEntry> LeaseRecurringCredits { get; set; }

    /// <summary>
    /// Each element pairs a recurring charge definition with the data of its previous charge.
    /// Callers reach the amount through two levels, for example entry.RecurringCharge.Amount.
    /// </summary>
    [JsonPropertyName("recurringCharges")]
    public List<RecurringChargeListEntry> RecurringCharges { get; set; }

    /// <summary>
    /// OccupantListEntry declares no properties, so every field inside an occupant object is
    /// skipped. Three occupant objects in the JSON give a list of three empty instances, which can
    /// be counted but carries no data. A JSON null element becomes a null entry. A bare string or
    /// number element throws JsonException, because the element type expects an object.
    /// </summary>
    [JsonPropertyName("occupants")]
    public List<OccupantListEntry> Occupants { get; set; }

    /// <summary>
    /// Same binding as the occupant list: PetListEntry has no members, so each pet object becomes
    /// an empty instance and only the list length survives.
    /// </summary>
    [JsonPropertyName("pets")]
    public List<PetListEntry> Pets { get; set; }

    /// <summary>
    /// VehicleListEntry has no members either, so this list keeps one empty instance per vehicle
    /// object and none of the vehicle's fields.
    /// </summary>
    [JsonPropertyName("vehicles")]
    public List<VehicleListEntry> Vehicles { get; set; }

    /// <summary>
    /// EmergencyContactListEntry has no members, so contact details inside each element are
    /// dropped. Only the number of elements can be read.
    /// </summary>
    [JsonPropertyName("emergencyContacts")]
    public List<EmergencyContactListEntry> EmergencyContacts { get; set; }

    /// <summary>
    /// Typed as string, so this property binds only from a JSON string or null. Under default
    /// options, a JSON object or number under this key makes the whole record fail with
    /// JsonException, not just this property.
    /// </summary>
    [JsonPropertyName("moveOutContact")]
    public string? MoveOutContact { get; set; }

    /// <summary>
    /// Each element wraps the transaction in an inner "transaction" object next to a "token"
    /// string. A posted amount is therefore read as entry.Transaction.Amount.
    /// </summary>
    [JsonPropertyName("transactions")] 
    public List<TransactionListEntry> Transactions { get; set; }
    
    /// <summary>
    /// RenewalListEntry declares no members, so renewal objects bind as empty instances, and only
    /// their count is kept.
    /// </summary>
    [JsonPropertyName("renewals")] 
    public List<RenewalListEntry> Renewals { get; set; }
    
    /// <summary>
    /// Bound once per record. When "balances" is missing, Balances is null, and every balance field
    /// behind it is unreachable.
    /// </summary>
    [JsonPropertyName("balances")] public BalancesData Balances { get; set; }
    
    /// <summary>
    /// This object holds the late-fee setting values, kept apart from the lease's own flags in
    /// LeaseData. Nothing here checks that this object and LeaseData.LateFeeSettingId describe the
    /// same setting.
    /// </summary>
    [JsonPropertyName("lateFeeSetting")] public LateFeeSettingData LateFeeSetting { get; set; }

    /// <summary>
    /// This is one of the three top-level booleans (with LeaseFeeBill and
    /// LeaseDocumentTransaction). JSON true and false bind directly and null stays null. Unlike the
    /// string flags elsewhere, a quoted value such as "true" or a number throws JsonException under
    /// default options.
    /// </summary>
    [JsonPropertyName("leaseFeeTransaction")] public bool? LeaseFeeTransaction { get; set; }

    /// <summary>
    /// This boolean sits beside the string LeaseData.LeaseFeeBillId. Nothing here keeps the two
    /// consistent, so code that relies on both must check each one.
    /// </summary>
    [JsonPropertyName("leaseFeeBill")] public bool? LeaseFeeBill { get; set; }

    /// <summary>
    /// LeaseFeeBillChargeListEntry has no members, so the charge objects in this list carry only
    /// their count.
    /// </summary>
    [JsonPropertyName("leaseFeeBillCharges")] public List<LeaseFeeBillChargeListEntry> LeaseFeeBillCharges { get; set; }
    
    /// <summary>
    /// Bound as plain text. A JSON object under this key fails deserialization under default
    /// options, as for MoveOutContact. The related identifier LeaseData.RentersInsuranceFileId is a
    /// separate string and is not compared with this one.
    /// </summary>
    [JsonPropertyName("rentersInsuranceFile")] public string? RentersInsuranceFile { get; set; }

    [JsonPropertyName("rentersInsuranceRequest")] public string? RentersInsuranceRequest { get; set; }

    [JsonPropertyName("tenantLiabilityInsurance")] public string? TenantLiabilityInsurance { get; set; }

    [JsonPropertyName("leaseDocumentTransaction")] public bool? LeaseDocumentTransaction { get; set; }

    /// <summary>
    /// The JSON key statementSettingID also appears in LeaseData and PortfolioData as strings. This
    /// class does not decide which of them applies.
    /// </summary>
    [JsonPropertyName("statementSetting")] public string? StatementSetting { get; set; }

    /// <summary>
    /// Every balance is kept as the received text. Adding two of them directly joins the strings:
    /// "125.00" + "10.00" gives "125.0010.00". They must be parsed to decimal first, which gives
    /// 135.00.
    /// </summary>
    public class BalancesData
    {
        /// <summary>
        /// No member relates the deposit figures to each other. Any total or difference across them
        /// has to be parsed and computed by the caller.
        /// </summary>
        [JsonPropertyName("depositBalance")] public string? DepositBalance { get; set; }

        [JsonPropertyName("generalDepositBalance")]
        public string? GeneralDepositBalance { get; set; }

        [JsonPropertyName("specializedDepositBalance")]
        public string? SpecializedDepositBalance { get; set; }

        [JsonPropertyName("unpaidTotalDepositBalance")]
        public string? UnpaidTotalDepositBalance { get; set; }

        [JsonPropertyName("unpaidGeneralDepositBalance")]
        public string? UnpaidGeneralDepositBalance { get; set; }

        [JsonPropertyName("unpaidSpecializedDepositBalance")]
        public string? UnpaidSpecializedDepositBalance { get; set; }

        [JsonPropertyName("currentDepositBalance")]
        public string? CurrentDepositBalance { get; set; }

        [JsonPropertyName("futureDepositBalance")]
        public string? FutureDepositBalance { get; set; }

        /// <summary>
        /// Held as text like every other balance. A null value here means the key was absent or
        /// null, not zero, so callers that treat it as 0 must do so explicitly.
        /// </summary>
        [JsonPropertyName("prepaymentBalance")]
        public string? PrepaymentBalance { get; set; }

        /// <summary>
        /// Parse with the invariant culture. decimal.Parse("125.50", CultureInfo.InvariantCulture)
        /// gives 125.50. Under a culture that uses "." as the group separator, the same call gives
        /// 12550. decimal.Parse(null) throws ArgumentNullException.
        /// </summary>
        [JsonPropertyName("currentBalance")] public string? CurrentBalance { get; set; }

        [JsonPropertyName("overdueChargeBalance")]
        public string? OverdueChargeBalance { get; set; }

        [JsonPropertyName("overdueRentBalance")]
        public string? OverdueRentBalance { get; set; }

        [JsonPropertyName("futureChargeBalance")]
        public string? FutureChargeBalance { get; set; }

        /// <summary>
        /// This is the last balance field, and it follows the same text and null rules as the
        /// others. Adding new balance keys needs only another attributed string property here.
        /// </summary>
        [JsonPropertyName("upcomingBalance")] public string? UpcomingBalance { get; set; }


    }
    /// <summary>
    /// Carries the late-fee setting values without applying any of them. Amounts, percents, hour
    /// counts and type identifiers are all strings, so no late fee is calculated anywhere in this
    /// class.
    /// </summary>
    public class LateFeeSettingData
    {
        [JsonPropertyName("lateFeeSettingID")] public string? LateFeeSettingId { get; set; }

        /// <summary>
        /// A string flag, so if (IsActive) does not compile. bool.Parse accepts "true" or "false"
        /// in any letter case. Any other text, such as "1", throws FormatException, so callers must
        /// compare the exact text the record uses.
        /// </summary>
        [JsonPropertyName("isActive")] public string? IsActive { get; set; }

        [JsonPropertyName("name")] public string? Name { get; set; }

        /// <summary>
        /// Integer use needs parsing. int.Parse("48") gives 48, while int.TryParse on null returns
        /// false and leaves 0. That 0 cannot be told apart from a real zero unless the return value
        /// is checked.
        /// </summary>
        [JsonPropertyName("gracePeriodHours")] public string? GracePeriodHours { get; set; }

        [JsonPropertyName("graceBalanceAmount")]
        public string? GraceBalanceAmount { get; set; }

        [JsonPropertyName("lateFeeTypeID")] public string? LateFeeTypeId { get; set; }

        [JsonPropertyName("initialLateFee")] public string? InitialLateFee { get; set; }

        /// <summary>
        /// The percent and minimum come in as separate strings. No rule combining them exists in
        /// this class; any combination is left to the caller.
        /// </summary>
        [JsonPropertyName("initialLateFeePercent")] public string? InitialLateFeePercent { get; set; }

        [JsonPropertyName("initialLateFeeMinimum")] public string? InitialLateFeeMinimum { get; set; }

        [JsonPropertyName("dailyLateFeeTypeID")] public string? DailyLateFeeTypeId { get; set; }

        [JsonPropertyName("dailyLateFee")] public string? DailyLateFee { get; set; }

        [JsonPropertyName("dailyLateFeePercent")] public string? DailyLateFeePercent { get; set; }

        [JsonPropertyName("maximumLateFeeTypeID")] public string? MaximumLateFeeTypeId { get; set; }

        [JsonPropertyName("maximumLateFeeAmount")] public string? MaximumLateFeeAmount { get; set; }

        [JsonPropertyName("maximumLateFeePercent")] public string? MaximumLateFeePercent { get; set; }

    }

    /// <summary>
    /// The largest section. It carries identifiers, lease dates, portal and payment flags,
    /// insurance details, move-out data and forwarding details. Only RentAmount is numeric; every
    /// other field is text or a list of text.
    /// </summary>
    public class LeaseData
    {
        /// <summary>
        /// The JSON key leaseID also appears in UnitData, RecurringChargeData and TransactionData.
        /// Each binds independently, and nothing here checks that they match.
        /// </summary>
        [JsonPropertyName("leaseID")] public string? LeaseId { get; set; }

        [JsonPropertyName("propertyID")] public string? PropertyId { get; set; }

        [JsonPropertyName("unitID")] public string? UnitId { get; set; }

        [JsonPropertyName("primaryLeaseStatusID")]
        public string? PrimaryLeaseStatusId { get; set; }

        [JsonPropertyName("leaseStatusID")] public string? LeaseStatusId { get; set; }

        [JsonPropertyName("moveOutStatusID")] public string? MoveOutStatusId { get; set; }

        [JsonPropertyName("assignedToUserID")] public string? AssignedToUserId { get; set; }

        [JsonPropertyName("applicationID")] public string? ApplicationId { get; set; }

        [JsonPropertyName("leaseDocumentTransactionID")]
        public string? LeaseDocumentTransactionId { get; set; }

        [JsonPropertyName("code")] public string? Code { get; set; }

        /// <summary>
        /// Bound as a list of strings, so each element must be a JSON string or null. An object
        /// element makes deserialization fail under default options.
        /// </summary>
        [JsonPropertyName("tenants")] public List<string>? Tenants { get; set; }

        /// <summary>
        /// Dates stay as text. Sorting the raw strings ordinally follows calendar order only when
        /// every value uses the same fixed-width, year-first layout. Otherwise parse to DateTime or
        /// DateOnly before comparing.
        /// </summary>
        [JsonPropertyName("moveInDate")] public string? MoveInDate { get; set; }

        [JsonPropertyName("startDate")] public string? StartDate { get; set; }

        [JsonPropertyName("endDate")] public string? EndDate { get; set; }

        [JsonPropertyName("tenantLiabilityInsuranceProviderID")]
        public string? TenantLiabilityInsuranceProviderId { get; set; }

        [JsonPropertyName("tenantLiabilityInsuranceEffectiveDate")]
        public string? TenantLiabilityInsuranceEffectiveDate { get; set; }

        [JsonPropertyName("rentersInsuranceCompany")]
        public string? RentersInsuranceCompany { get; set; }

        [JsonPropertyName("rentersInsurancePolicyNumber")]
        public string? RentersInsurancePolicyNumber { get; set; }

        [JsonPropertyName("rentersInsuranceExpirationDate")]
        public string? RentersInsuranceExpirationDate { get; set; }

        [JsonPropertyName("rentersInsuranceFileID")]
        public string? RentersInsuranceFileId { get; set; }

        [JsonPropertyName("leaseFeeTransactionID")]
        public string? LeaseFeeTransactionId { get; set; }

        [JsonPropertyName("leaseFeeBillID")] public string? LeaseFeeBillId { get; set; }

        [JsonPropertyName("dateTimeCreated")] public string? DateTimeCreated { get; set; }

        [JsonPropertyName("dateTimeModified")] public string? DateTimeModified { get; set; }

        /// <summary>
        /// Holds the same JSON key name as LateFeeSettingData.LateFeeSettingId. The two properties
        /// are filled separately from their own sections.
        /// </summary>
        [JsonPropertyName("lateFeeSettingID")] public string? LateFeeSettingId { get; set; }

        [JsonPropertyName("isPortalDisabled")] public string? IsPortalDisabled { get; set; }

        [JsonPropertyName("isPortalPaymentDisabled")]
        public string? IsPortalPaymentDisabled { get; set; }

        [JsonPropertyName("isCertifiedFundsRequired")]
        public string? IsCertifiedFundsRequired { get; set; }

        /// <summary>
        /// A text flag like IsActive. Deciding whether late fees apply means comparing this string,
        /// possibly together with the separate late-fee setting object, and the caller has to do
        /// that.
        /// </summary>
        [JsonPropertyName("isLateFeesActive")] public string? IsLateFeesActive { get; set; }

        [JsonPropertyName("allowedPaymentAmountTypeID")]
        public string? AllowedPaymentAmountTypeId { get; set; }

        [JsonPropertyName("isAchDisabled")] public string? IsAchDisabled { get; set; }

        [JsonPropertyName("isCreditCardDisabled")]
        public string? IsCreditCardDisabled { get; set; }

        [JsonPropertyName("isCashDisabled")] public string? IsCashDisabled { get; set; }

        [JsonPropertyName("closedDate")] public string? ClosedDate { get; set; }

        [JsonPropertyName("closedDescription")]
        public string? ClosedDescription { get; set; }

        [JsonPropertyName("noticeDate")] public string? NoticeDate { get; set; }

        [JsonPropertyName("expectedMoveOutDate")]
        public string? ExpectedMoveOutDate { get; set; }

        [JsonPropertyName("moveOutDate")] public string? MoveOutDate { get; set; }

        [JsonPropertyName("depositRefundDueDate")]
        public string? DepositRefundDueDate { get; set; }

        /// <summary>
        /// The same key also binds in PropertyData. This class gives neither value precedence, so a
        /// caller reading both has to choose.
        /// </summary>
        [JsonPropertyName("leaseReturnChargeAmount")]
        public string? LeaseReturnChargeAmount { get; set; }

        [JsonPropertyName("moveOutReasonID")] public string? MoveOutReasonId { get; set; }

        [JsonPropertyName("moveOutUnitAvailabilityDate")]
        public string? MoveOutUnitAvailabilityDate { get; set; }

        [JsonPropertyName("moveOutTenantRemarks")]
        public string? MoveOutTenantRemarks { get; set; }

        [JsonPropertyName("moveOutLeaseTenantID")]
        public string? MoveOutLeaseTenantId { get; set; }

        [JsonPropertyName("isLeaseAgreementViolated")]
        public string? IsLeaseAgreementViolated { get; set; }

        /// <summary>
        /// The forwarding fields bind one by one, and any of them may be null independently.
        /// Building a full mailing block must tolerate gaps, such as a null ForwardingAddress2.
        /// </summary>
        [JsonPropertyName("forwardingName")] public string? ForwardingName { get; set; }

        [JsonPropertyName("forwardingCountryID")]
        public string? ForwardingCountryId { get; set; }

        [JsonPropertyName("forwardingAddress")]
        public string? ForwardingAddress { get; set; }

        [JsonPropertyName("forwardingAddress2")]
        public string? ForwardingAddress2 { get; set; }

        [JsonPropertyName("forwardingCity")] public string? ForwardingCity { get; set; }

        [JsonPropertyName("forwardingStateID")]
        public string? ForwardingStateId { get; set; }

        [JsonPropertyName("forwardingPostalCode")]
        public string? ForwardingPostalCode { get; set; }

        [JsonPropertyName("forwardingEmail")] public string? ForwardingEmail { get; set; }

        [JsonPropertyName("forwardingPhone")] public string? ForwardingPhone { get; set; }

        [JsonPropertyName("moveOutTenantReason")]
        public string? MoveOutTenantReason { get; set; }

        [JsonPropertyName("tenantRefundPayoutTypeID")]
        public string? TenantRefundPayoutTypeId { get; set; }

        [JsonPropertyName("statementSettingID")]
        public string? StatementSettingId { get; set; }

        [JsonPropertyName("sendStatements")] public string? SendStatements { get; set; }

        [JsonPropertyName("isFromImport")] public string? IsFromImport { get; set; }

        [JsonPropertyName("importSourceKey")] public string? ImportSourceKey { get; set; }

        [JsonPropertyName("isTenantPastDueNoticeEnabled")]
        public string? IsTenantPastDueNoticeEnabled { get; set; }

        [JsonPropertyName("rentvineInsuranceEnrollmentID")]
        public string? RentvineInsuranceEnrollmentId { get; set; }

        [JsonPropertyName("rentvineInsuranceEnrollmentStatusID")]
        public string? RentvineInsuranceEnrollmentStatusId { get; set; }

        [JsonPropertyName("rentvineInsurancePackageID")]
        public string? RentvineInsurancePackageId { get; set; }

        [JsonPropertyName("leaseActivationOptionID")]
        public string? LeaseActivationOptionId { get; set; }

        [JsonPropertyName("increaseEligibilityDate")]
        public string? IncreaseEligibilityDate { get; set; }

        [JsonPropertyName("isAutoClosed")] public string? IsAutoClosed { get; set; }

        [JsonPropertyName("isPublicStatementEnabled")]
        public string? IsPublicStatementEnabled { get; set; }

        /// <summary>
        /// The only integer-typed field. A JSON number such as 1200 binds. Under default options,
        /// 1200.5, the string "1200", or a value outside the range of long throws JsonException.
        /// UnitData.Rent is a string and is not compared with this value.
        /// </summary>
        [JsonPropertyName("rentAmount")] public long? RentAmount { get; set; }

    }

    /// <summary>
    /// Account settings: classification flags, bank and check printing details, gateway identifiers
    /// and nacha-prefixed file settings. All of them are strings, so none is validated or converted
    /// here.
    /// </summary>
    public class OperatingAccountData
    {
        [JsonPropertyName("accountID")] public string? AccountId { get; set; }

        [JsonPropertyName("parentAccountID")] public string? ParentAccountId { get; set; }

        [JsonPropertyName("accountTypeID")] public string? AccountTypeId { get; set; }

        [JsonPropertyName("accountCategoryID")]
        public string? AccountCategoryId { get; set; }

        [JsonPropertyName("number")] public string? Number { get; set; }

        [JsonPropertyName("name")] public string? Name { get; set; }

        [JsonPropertyName("isActive")] public string? IsActive { get; set; }

        [JsonPropertyName("isSubjectToManagementFees")]
        public string? IsSubjectToManagementFees { get; set; }

        [JsonPropertyName("isSubjectToLateFees")]
        public string? IsSubjectToLateFees { get; set; }

        [JsonPropertyName("isDeposit")] public string? IsDeposit { get; set; }

        [JsonPropertyName("depositTypeID")] public string? DepositTypeId { get; set; }

        [JsonPropertyName("isEscrow")] public string? IsEscrow { get; set; }

        [JsonPropertyName("isRent")] public string? IsRent { get; set; }

        [JsonPropertyName("isSubsidized")] public string? IsSubsidized { get; set; }

        [JsonPropertyName("isTaxable")] public string? IsTaxable { get; set; }

        [JsonPropertyName("isSubjectToSalesTax")]
        public string? IsSubjectToSalesTax { get; set; }

        [JsonPropertyName("isSubjectToMarkup")]
        public string? IsSubjectToMarkup { get; set; }

        [JsonPropertyName("isPrepayment")] public string? IsPrepayment { get; set; }

        [JsonPropertyName("isManagementFee")] public string? IsManagementFee { get; set; }

        [JsonPropertyName("isBudgetEnabled")] public string? IsBudgetEnabled { get; set; }

        [JsonPropertyName("isHeld")] public string? IsHeld { get; set; }

        [JsonPropertyName("bankName")] public string? BankName { get; set; }

        [JsonPropertyName("bankAccountTypeID")]
        public string? BankAccountTypeId { get; set; }

        /// <summary>
        /// The record carries a truncated account number and a ciphertext identifier rather than
        /// any full account number field. Nothing here resolves the identifier.
        /// </summary>
        [JsonPropertyName("bankAccountCiphertextID")]
        public string? BankAccountCiphertextId { get; set; }

        [JsonPropertyName("bankAccountNumberTruncated")]
        public string? BankAccountNumberTruncated { get; set; }

        [JsonPropertyName("bankAccountAddress")] public string? BankAccountAddress { get; set; }

        [JsonPropertyName("bankAccountAddress2")]
        public string? BankAccountAddress2 { get; set; }

        [JsonPropertyName("bankAccountCity")] public string? BankAccountCity { get; set; }

        [JsonPropertyName("bankAccountStateID")]
        public string? BankAccountStateId { get; set; }

        [JsonPropertyName("bankAccountPostalCode")]
        public string? BankAccountPostalCode { get; set; }

        [JsonPropertyName("bankAccountCountryID")]
        public string? BankAccountCountryId { get; set; }

        [JsonPropertyName("isCheckingEnabled")]
        public string? IsCheckingEnabled { get; set; }

        [JsonPropertyName("checkCompanyName")] public string? CheckCompanyName { get; set; }

        [JsonPropertyName("checkSignatory")] public string? CheckSignatory { get; set; }

        [JsonPropertyName("checkAddress")] public string? CheckAddress { get; set; }

        [JsonPropertyName("checkAddress2")] public string? CheckAddress2 { get; set; }

        [JsonPropertyName("checkCity")] public string? CheckCity { get; set; }

        [JsonPropertyName("checkStateID")] public string? CheckStateId { get; set; }

        [JsonPropertyName("checkPostalCode")] public string? CheckPostalCode { get; set; }

        [JsonPropertyName("checkCountryID")] public string? CheckCountryId { get; set; }

        /// <summary>
        /// Incrementing needs parsing. long.Parse("1005") + 1 gives 1006, while "1005" + 1 gives
        /// the string "10051".
        /// </summary>
        [JsonPropertyName("bankAccountNextCheckNumber")]
        public string? BankAccountNextCheckNumber { get; set; }

        [JsonPropertyName("bankAccountNextDepositNumber")]
        public string? BankAccountNextDepositNumber { get; set; }

        [JsonPropertyName("checkTemplateID")]
        public string? CheckTemplateId { get; set; }

        [JsonPropertyName("creditCardGatewayID")]
        public string? CreditCardGatewayId { get; set; }

        [JsonPropertyName("achGatewayID")] public string? AchGatewayId { get; set; }

        [JsonPropertyName("cashCardGatewayID")]
        public string? CashCardGatewayId { get; set; }

        [JsonPropertyName("remoteCheckGatewayID")]
        public string? RemoteCheckGatewayId { get; set; }

        [JsonPropertyName("isFromImport")] public string? IsFromImport { get; set; }

        [JsonPropertyName("importSourceKey")] public string? ImportSourceKey { get; set; }

        /// <summary>
        /// The nacha-prefixed fields bind as independent strings. Nothing checks that they form a
        /// complete set when the enabled flag is set.
        /// </summary>
        [JsonPropertyName("isNachaEnabled")] public string? IsNachaEnabled { get; set; }

        [JsonPropertyName("isNachaFileBalanced")]
        public string? IsNachaFileBalanced { get; set; }

        [JsonPropertyName("nachaOriginName")] public string? NachaOriginName { get; set; }

        [JsonPropertyName("nachaOriginNumber")]
        public string? NachaOriginNumber { get; set; }

        [JsonPropertyName("nachaDestinationName")]
        public string? NachaDestinationName { get; set; }

        [JsonPropertyName("nachaDestinationNumber")]
        public string? NachaDestinationNumber { get; set; }

        [JsonPropertyName("nachaCompanyIdentification")]
        public string? NachaCompanyIdentification { get; set; }

        [JsonPropertyName("nachaCompanyName")]
        public string? NachaCompanyName { get; set; }

        [JsonPropertyName("nachaOriginatingFinancialInstitutionID")]
        public string? NachaOriginatingFinancialInstitutionId { get; set; }

        [JsonPropertyName("nachaAdapterID")] public string? NachaAdapterId { get; set; }

        [JsonPropertyName("isBillApprovalExempt")]
        public string? IsBillApprovalExempt { get; set; }

        [JsonPropertyName("exportInvoiceServiceName")]
        public string? ExportInvoiceServiceName { get; set; }

        [JsonPropertyName("dateTimeCreated")] public string? DateTimeCreated { get; set; }

        [JsonPropertyName("dateTimeModified")] public string? DateTimeModified { get; set; }

        [JsonPropertyName("dateTimeDeactivated")]
        public string? DateTimeDeactivated { get; set; }

    }

    /// <summary>
    /// The ownership section. It holds contact shares, distribution limits, reserves, statement
    /// settings and status flags, all as text except the contact list.
    /// </summary>
    public class PortfolioData
    {
        [JsonPropertyName("portfolioID")] public string? PortfolioId { get; set; }

        [JsonPropertyName("code")] public string? Code { get; set; }

        [JsonPropertyName("name")] public string? Name { get; set; }

        /// <summary>
        /// Marked nullable, unlike the top-level lists. The element type ContactListEntry does
        /// declare members, so contact data survives binding.
        /// </summary>
        [JsonPropertyName("contacts")] public List<ContactListEntry>? Contacts { get; set; }

        [JsonPropertyName("postingSettingID")]
        public string? PostingSettingId { get; set; }

        [JsonPropertyName("assignedToUserID")] public string? AssignedToUserId { get; set; }

        /// <summary>
        /// Minimum and maximum are separate strings. Nothing ensures the minimum does not exceed
        /// the maximum once parsed.
        /// </summary>
        [JsonPropertyName("minimumDistributionAmount")]
        public string? MinimumDistributionAmount { get; set; }

        [JsonPropertyName("maximumDistributionAmount")]
        public string? MaximumDistributionAmount { get; set; }

        [JsonPropertyName("reserveAmount")] public string? ReserveAmount { get; set; }

        [JsonPropertyName("additionalReserveAmount")]
        public string? AdditionalReserveAmount { get; set; }

        [JsonPropertyName("additionalReserveDescription")]
        public string? AdditionalReserveDescription { get; set; }

        [JsonPropertyName("overdraftOverrideAmount")]
        public string? OverdraftOverrideAmount { get; set; }

        /// <summary>
        /// Month arithmetic needs parsing: int.Parse("12") gives 12. Null or non-numeric text
        /// fails, so TryParse is the path that does not throw.
        /// </summary>
        [JsonPropertyName("fiscalYearEndMonth")] public string? FiscalYearEndMonth { get; set; }

        [JsonPropertyName("statementSettingID")]
        public string? StatementSettingId { get; set; }

        [JsonPropertyName("sendStatements")] public string? SendStatements { get; set; }

        [JsonPropertyName("holdDistributions")]
        public string? HoldDistributions { get; set; }

        [JsonPropertyName("holdDistributionsDescription")]
        public string? HoldDistributionsDescription { get; set; }

        [JsonPropertyName("isActive")] public string? IsActive { get; set; }

        [JsonPropertyName("isLiveLedgerEnabled")]
        public string? IsLiveLedgerEnabled { get; set; }

        [JsonPropertyName("isBalanceNoticeDisabled")]
        public string? IsBalanceNoticeDisabled { get; set; }

        [JsonPropertyName("dateTimeCreated")] public string? DateTimeCreated { get; set; }

        [JsonPropertyName("dateTimeModified")] public string? DateTimeModified { get; set; }

        [JsonPropertyName("dateTimeDeactivated")]
        public string? DateTimeDeactivated { get; set; }

        [JsonPropertyName("isFromImport")] public string? IsFromImport { get; set; }

        [JsonPropertyName("importSourceKey")] public string? ImportSourceKey { get; set; }

        [JsonPropertyName("isPublicStatementEnabled")]
        public string? IsPublicStatementEnabled { get; set; }

        [JsonPropertyName("dateClosed")] public string? DateClosed { get; set; }

    }

    /// <summary>
    /// One owner share. Percent values are text, so two entries "60" and "40" parse to 60 and 40
    /// and add to 100. Concatenating the raw text instead gives "6040".
    /// </summary>
    public class ContactListEntry
    {
        [JsonPropertyName("contactID")] public string? ContactId { get; set; }

        [JsonPropertyName("percentOwned")] public string? PercentOwned { get; set; }

        [JsonPropertyName("percentDistributed")]
        public string? PercentDistributed { get; set; }

        [JsonPropertyName("name")] public string? Name { get; set; }

    }

    /// <summary>
    /// Names the accounts a posting setting points to, by identifier only. OperatingAccountId here
    /// is a separate string from OperatingAccountData.AccountId, and the two are not compared.
    /// </summary>
    public class PostingSettingData
    {
        [JsonPropertyName("postingSettingID")] public string? PostingSettingId { get; set; }

        [JsonPropertyName("name")] public string? Name { get; set; }

        [JsonPropertyName("operatingAccountID")]
        public string? OperatingAccountId { get; set; }

        [JsonPropertyName("escrowAccountID")] public string? EscrowAccountId { get; set; }

        [JsonPropertyName("leaseRefundAccountID")]
        public string? LeaseRefundAccountId { get; set; }

        [JsonPropertyName("isActive")] public string? IsActive { get; set; }

    }

    /// <summary>
    /// The property section: address parts, insurance, warranty and contract fields, markup values
    /// and tax settings. All are strings.
    /// </summary>
    public class PropertyData
    {
        [JsonPropertyName("propertyID")] public string? PropertyId { get; set; }

        [JsonPropertyName("propertyImageID")] public string? PropertyImageId { get; set; }

        [JsonPropertyName("propertyTypeID")] public string? PropertyTypeId { get; set; }

        [JsonPropertyName("isMultiUnit")] public string? IsMultiUnit { get; set; }

        [JsonPropertyName("isActive")] public string? IsActive { get; set; }

        [JsonPropertyName("portfolioID")] public string? PortfolioId { get; set; }

        [JsonPropertyName("managementFeeSettingID")]
        public string? ManagementFeeSettingId { get; set; }

        [JsonPropertyName("name")] public string? Name { get; set; }

        [JsonPropertyName("countryID")] public string? CountryId { get; set; }

        [JsonPropertyName("address")] public string? Address { get; set; }

        [JsonPropertyName("streetNumber")] public string? StreetNumber { get; set; }

        [JsonPropertyName("streetName")] public string? StreetName { get; set; }

        [JsonPropertyName("address2")] public string? Address2 { get; set; }

        [JsonPropertyName("stateID")] public string? StateId { get; set; }

        [JsonPropertyName("city")] public string? City { get; set; }

        [JsonPropertyName("postalCode")] public string? PostalCode { get; set; }

        /// <summary>
        /// Coordinates are text. double.Parse with CultureInfo.InvariantCulture reads "35.5" as
        /// 35.5. Under a culture that uses a comma as the decimal separator, the same text is read
        /// differently.
        /// </summary>
        [JsonPropertyName("latitude")] public string? Latitude { get; set; }

        [JsonPropertyName("longitude")] public string? Longitude { get; set; }

        [JsonPropertyName("county")] public string? County { get; set; }

        [JsonPropertyName("assignedToUserID")] public string? AssignedToUserId { get; set; }

        [JsonPropertyName("legalDescription")]
        public string? LegalDescription { get; set; }

        [JsonPropertyName("maintenanceLimitAmount")]
        public string? MaintenanceLimitAmount { get; set; }

        /// <summary>
        /// Kept as text, so range checks such as comparing it with the current year need int
        /// parsing first.
        /// </summary>
        [JsonPropertyName("yearBuilt")] public string? YearBuilt { get; set; }

        [JsonPropertyName("dateTimeModified")] public string? DateTimeModified { get; set; }

        [JsonPropertyName("dateTimeDeactivated")]
        public string? DateTimeDeactivated { get; set; }

        [JsonPropertyName("isFromImport")] public string? IsFromImport { get; set; }

        [JsonPropertyName("dateInsuranceExpires")]
        public string? DateInsuranceExpires { get; set; }

        [JsonPropertyName("dateWarrantyExpires")]
        public string? DateWarrantyExpires { get; set; }

        [JsonPropertyName("maintenanceNotes")] public string? MaintenanceNotes { get; set; }

        [JsonPropertyName("applicationTemplateID")]
        public string? ApplicationTemplateId { get; set; }

        [JsonPropertyName("reserveAmount")] public string? ReserveAmount { get; set; }

        [JsonPropertyName("markupPercent")] public string? MarkupPercent { get; set; }

        [JsonPropertyName("markupAmount")] public string? MarkupAmount { get; set; }

        [JsonPropertyName("markupAmountMin")] public string? MarkupAmountMin { get; set; }

        [JsonPropertyName("markupAmountMax")] public string? MarkupAmountMax { get; set; }

        [JsonPropertyName("dateContractBegins")]
        public string? DateContractBegins { get; set; }

        [JsonPropertyName("dateContractEnds")] public string? DateContractEnds { get; set; }

        [JsonPropertyName("commercialClassTypeID")]
        public string? CommercialClassTypeId { get; set; }

        [JsonPropertyName("salesTaxSettingID")] public string? SalesTaxSettingId { get; set; }

        [JsonPropertyName("withholdingTaxAgencyID")]
        public string? WithholdingTaxAgencyId { get; set; }

        [JsonPropertyName("insuranceCompany")] public string? InsuranceCompany { get; set; }

        [JsonPropertyName("insuranceAgent")] public string? InsuranceAgent { get; set; }

        [JsonPropertyName("insurancePolicyNumber")]
        public string? InsurancePolicyNumber { get; set; }

        [JsonPropertyName("insuranceContactDetails")]
        public string? InsuranceContactDetails { get; set; }

        /// <summary>
        /// The same key also binds in LeaseData. Each copy is filled from its own section and may
        /// differ.
        /// </summary>
        [JsonPropertyName("leaseReturnChargeAmount")]
        public string? LeaseReturnChargeAmount { get; set; }

        [JsonPropertyName("propertyShowingProviderID")]
        public string? PropertyShowingProviderId { get; set; }

        [JsonPropertyName("dateTimeCreated")] public string? DateTimeCreated { get; set; }

        [JsonPropertyName("importSourceKey")] public string? ImportSourceKey { get; set; }

    }

    /// <summary>
    /// Pairs a charge definition with the data of its previous charge. PreviousCharge is null when
    /// that key is missing or null, so entry.PreviousCharge.Amount needs a null check.
    /// </summary>
    public class RecurringChargeListEntry
    {
        [JsonPropertyName("recurringCharge")] public RecurringChargeData RecurringCharge { get; set; }

        [JsonPropertyName("previousCharge")] public PreviousChargeData PreviousCharge { get; set; }

    }

    /// <summary>
    /// Any difference between Amount and AmountPaid must come from parsed values. "100.00" and
    /// "40.00" give 60.00 as decimals, whereas subtracting strings does not compile.
    /// </summary>
    public class PreviousChargeData
    {
        [JsonPropertyName("datePosted")] public string? DatePosted { get; set; }

        [JsonPropertyName("amount")] public string? Amount { get; set; }

        [JsonPropertyName("amountPaid")] public string? AmountPaid { get; set; }

    }

    /// <summary>
    /// The recurring charge definition. Schedule values such as due day, frequency and status are
    /// free text with no enumeration or range check in this class.
    /// </summary>
    public class RecurringChargeData
    {
        [JsonPropertyName("leaseRecurringChargeID")]
        public string? LeaseRecurringChargeId { get; set; }

        [JsonPropertyName("leaseID")] public string? LeaseId { get; set; }

        [JsonPropertyName("accountID")] public string? AccountId { get; set; }

        [JsonPropertyName("amount")] public string? Amount { get; set; }

        [JsonPropertyName("description")] public string? Description { get; set; }

        /// <summary>
        /// DayDue is a string, so int.Parse("15") gives 15. Nothing limits it to a valid day
        /// number.
        /// </summary>
        [JsonPropertyName("dayDue")] public string? DayDue { get; set; }

        [JsonPropertyName("frequency")] public string? Frequency { get; set; }

        [JsonPropertyName("startDate")] public string? StartDate { get; set; }

        [JsonPropertyName("endDate")] public string? EndDate { get; set; }

        [JsonPropertyName("recurringStatusID")] public string? RecurringStatusId { get; set; }

        /// <summary>
        /// Held as received. Choosing the next charge across many entries requires parsing each
        /// value to a date before comparing.
        /// </summary>
        [JsonPropertyName("nextChargeDate")] public string? NextChargeDate { get; set; }

        [JsonPropertyName("isMoveInCharge")] public string? IsMoveInCharge { get; set; }

        [JsonPropertyName("isFromImport")] public string? IsFromImport { get; set; }

        [JsonPropertyName("importSourceKey")] public string? ImportSourceKey { get; set; }

        [JsonPropertyName("recurringObjectID")]
        public string? RecurringObjectId { get; set; }

    }

    /// <summary>
    /// The wrapper around one transaction. Transaction is null when the inner object is missing,
    /// even if Token is present.
    /// </summary>
    public class TransactionListEntry
    {
        [JsonPropertyName("transaction")] public TransactionData Transaction { get; set; }

        /// <summary>
        /// Carried as opaque text. Nothing in this class reads or checks it.
        /// </summary>
        [JsonPropertyName("token")] public string? Token { get; set; }

    }

    /// <summary>
    /// One ledger transaction: ledger and account identifiers, amounts and fees, return, management
    /// fee and sales tax details, gateway and settlement identifiers, and posting dates. Every
    /// field is a string.
    /// </summary>
    public class TransactionData
    {
        [JsonPropertyName("transactionID")] public string? TransactionId { get; set; }

        [JsonPropertyName("transactionTypeID")] public string? TransactionTypeId { get; set; }

        [JsonPropertyName("managementFeeMode")]
        public string? ManagementFeeMode { get; set; }

        [JsonPropertyName("primaryLedgerID")] public string? PrimaryLedgerId { get; set; }

        [JsonPropertyName("portfolioID")] public string? PortfolioId { get; set; }

        [JsonPropertyName("propertyID")] public string? PropertyId { get; set; }

        [JsonPropertyName("unitID")] public string? UnitId { get; set; }

        [JsonPropertyName("leaseID")] public string? LeaseId { get; set; }

        [JsonPropertyName("billID")] public string? BillId { get; set; }

        [JsonPropertyName("contactID")] public string? ContactId { get; set; }

        [JsonPropertyName("bankAccountID")] public string? BankAccountId { get; set; }

        [JsonPropertyName("chargeAccountID")] public string? ChargeAccountId { get; set; }

        [JsonPropertyName("equityAccountID")] public string? EquityAccountId { get; set; }

        [JsonPropertyName("destinationBankAccountID")]
        public string? DestinationBankAccountId { get; set; }

        [JsonPropertyName("managementFeeIncomeAccountID")]
        public string? ManagementFeeIncomeAccountId { get; set; }

        [JsonPropertyName("prepaymentAccountFilterTypeID")]
        public string? PrepaymentAccountFilterTypeId { get; set; }

        [JsonPropertyName("prepaymentAccountID")]
        public string? PrepaymentAccountId { get; set; }

        [JsonPropertyName("unallocatedAccountID")]
        public string? UnallocatedAccountId { get; set; }

        [JsonPropertyName("payoutID")] public string? PayoutId { get; set; }

        [JsonPropertyName("payoutReturnID")] public string? PayoutReturnId { get; set; }

        /// <summary>
        /// Amount, AmountPaid and AmountAllocated are independent strings. Balances computed from
        /// them must parse each one, and null must be handled before parsing.
        /// </summary>
        [JsonPropertyName("amount")] public string? Amount { get; set; }

        [JsonPropertyName("amountPaid")] public string? AmountPaid { get; set; }

        [JsonPropertyName("amountAllocated")] public string? AmountAllocated { get; set; }

        [JsonPropertyName("processingFee")] public string? ProcessingFee { get; set; }

        [JsonPropertyName("convenienceFee")] public string? ConvenienceFee { get; set; }

        [JsonPropertyName("convenienceFeeTransactionID")]
        public string? ConvenienceFeeTransactionId { get; set; }

        [JsonPropertyName("description")] public string? Description { get; set; }

        [JsonPropertyName("reference")] public string? Reference { get; set; }

        [JsonPropertyName("receivedFrom")] public string? ReceivedFrom { get; set; }

        [JsonPropertyName("returnTransactionID")]
        public string? ReturnTransactionId { get; set; }

        [JsonPropertyName("returnTypeID")] public string? ReturnTypeId { get; set; }

        [JsonPropertyName("returnDescription")]
        public string? ReturnDescription { get; set; }

        [JsonPropertyName("paymentTypeID")] public string? PaymentTypeId { get; set; }

        [JsonPropertyName("billChargeTransactionID")]
        public string? BillChargeTransactionId { get; set; }

        [JsonPropertyName("billCreditTransactionID")]
        public string? BillCreditTransactionId { get; set; }

        [JsonPropertyName("discountAmount")] public string? DiscountAmount { get; set; }

        [JsonPropertyName("markupAmount")] public string? MarkupAmount { get; set; }

        [JsonPropertyName("managementFeeAmountPaid")]
        public string? ManagementFeeAmountPaid { get; set; }

        [JsonPropertyName("isAdditionalManagementFee")]
        public string? IsAdditionalManagementFee { get; set; }

        /// <summary>
        /// Percent as text. Applying it to an amount takes two parses and a multiply: 100.00 × 8 /
        /// 100 gives 8.00.
        /// </summary>
        [JsonPropertyName("managementFeePercent")]
        public string? ManagementFeePercent { get; set; }

        [JsonPropertyName("isSuppressed")] public string? IsSuppressed { get; set; }

        [JsonPropertyName("managementFeeExpenseAccountID")]
        public string? ManagementFeeExpenseAccountId { get; set; }

        [JsonPropertyName("managementFeePeriodDate")]
        public string? ManagementFeePeriodDate { get; set; }

        [JsonPropertyName("managementFeeSalesTaxSettingID")]
        public string? ManagementFeeSalesTaxSettingId { get; set; }

        [JsonPropertyName("managementFeeSalesTaxAmountPaid")]
        public string? ManagementFeeSalesTaxAmountPaid { get; set; }

        [JsonPropertyName("managementFeeSalesTaxPercent")]
        public string? ManagementFeeSalesTaxPercent { get; set; }

        [JsonPropertyName("managementFeeSalesTaxIncomeAccountID")]
        public string? ManagementFeeSalesTaxIncomeAccountId { get; set; }

        [JsonPropertyName("managementFeeSalesTaxExpenseAccountID")]
        public string? ManagementFeeSalesTaxExpenseAccountId { get; set; }

        [JsonPropertyName("managementFeeBatchID")]
        public string? ManagementFeeBatchId { get; set; }

        [JsonPropertyName("isSalesTaxCharge")] public string? IsSalesTaxCharge { get; set; }

        [JsonPropertyName("salesTaxSettingID")] public string? SalesTaxSettingId { get; set; }

        [JsonPropertyName("salesTaxInitiatedFromTransactionID")]
        public string? SalesTaxInitiatedFromTransactionId { get; set; }

        /// <summary>
        /// Excluding voided rows means comparing this string's text. Rows with a null value pass
        /// through any check that only matches a specific text.
        /// </summary>
        [JsonPropertyName("isVoided")] public string? IsVoided { get; set; }

        [JsonPropertyName("bankAccountGatewayID")]
        public string? BankAccountGatewayId { get; set; }

        [JsonPropertyName("bankAccountGatewayTransactionID")]
        public string? BankAccountGatewayTransactionId { get; set; }

        [JsonPropertyName("settlementID")] public string? SettlementId { get; set; }

        [JsonPropertyName("paymentAccountName")]
        public string? PaymentAccountName { get; set; }

        [JsonPropertyName("paymentAccountNumberTruncated")]
        public string? PaymentAccountNumberTruncated { get; set; }

        [JsonPropertyName("depositID")] public string? DepositId { get; set; }

        [JsonPropertyName("reconciliationID")] public string? ReconciliationId { get; set; }

        [JsonPropertyName("achStatusID")] public string? AchStatusId { get; set; }

        [JsonPropertyName("bankTransferID")] public string? BankTransferId { get; set; }

        [JsonPropertyName("lateFeePeriod")] public string? LateFeePeriod { get; set; }

        [JsonPropertyName("isFromManager")] public string? IsFromManager { get; set; }

        [JsonPropertyName("isMoveInCharge")] public string? IsMoveInCharge { get; set; }

        [JsonPropertyName("isProrated")] public string? IsProrated { get; set; }

        [JsonPropertyName("isMoveOutTransaction")]
        public string? IsMoveOutTransaction { get; set; }

        [JsonPropertyName("moveOutAmount")] public string? MoveOutAmount { get; set; }

        [JsonPropertyName("discountMarkupBillChargeTransactionID")]
        public string? DiscountMarkupBillChargeTransactionId { get; set; }

        [JsonPropertyName("recurringObjectID")]
        public string? RecurringObjectId { get; set; }

        [JsonPropertyName("withholdingTaxAgencyID")]
        public string? WithholdingTaxAgencyId { get; set; }

        [JsonPropertyName("withholdingTaxContactID")]
        public string? WithholdingTaxContactId { get; set; }

        /// <summary>
        /// The posting date arrives as text, so date filters must parse it. Ordinal text comparison
        /// is reliable only for one fixed-width, year-first layout.
        /// </summary>
        [JsonPropertyName("datePosted")] public string? DatePosted { get; set; }

        [JsonPropertyName("dateTimeCreated")] public string? DateTimeCreated { get; set; }

        [JsonPropertyName("dateTimeModified")] public string? DateTimeModified { get; set; }

    }

    /// <summary>
    /// The unit section: address parts, size and room counts, rent and deposit figures, status
    /// fields and instruction notes, all as strings.
    /// </summary>
    public class UnitData
    {
        [JsonPropertyName("unitID")] public string? UnitId { get; set; }

        [JsonPropertyName("propertyID")] public string? PropertyId { get; set; }

        [JsonPropertyName("propertyImageID")] public string? PropertyImageId { get; set; }

        [JsonPropertyName("isActive")] public string? IsActive { get; set; }

        [JsonPropertyName("name")] public string? Name { get; set; }

        [JsonPropertyName("address")] public string? Address { get; set; }

        [JsonPropertyName("streetNumber")] public string? StreetNumber { get; set; }

        [JsonPropertyName("streetName")] public string? StreetName { get; set; }

        [JsonPropertyName("address2")] public string? Address2 { get; set; }

        [JsonPropertyName("stateID")] public string? StateId { get; set; }

        [JsonPropertyName("city")] public string? City { get; set; }

        [JsonPropertyName("postalCode")] public string? PostalCode { get; set; }

        [JsonPropertyName("latitude")] public string? Latitude { get; set; }

        [JsonPropertyName("longitude")] public string? Longitude { get; set; }

        /// <summary>
        /// Rent is a string here, while LeaseData.RentAmount is long?. A JSON number under "rent"
        /// fails binding under default options, the reverse of the rule for RentAmount.
        /// </summary>
        [JsonPropertyName("rent")] public string? Rent { get; set; }

        [JsonPropertyName("deposit")] public string? Deposit { get; set; }

        [JsonPropertyName("size")] public string? Size { get; set; }

        [JsonPropertyName("beds")] public string? Beds { get; set; }

        [JsonPropertyName("fullBaths")] public string? FullBaths { get; set; }

        [JsonPropertyName("halfBaths")] public string? HalfBaths { get; set; }

        /// <summary>
        /// Filled from the unit object itself, separate from LeaseData.LeaseId.
        /// </summary>
        [JsonPropertyName("leaseID")] public string? LeaseId { get; set; }

        [JsonPropertyName("dateTimeCreated")] public string? DateTimeCreated { get; set; }

        [JsonPropertyName("dateTimeModified")] public string? DateTimeModified { get; set; }

        [JsonPropertyName("dateTimeDeactivated")]
        public string? DateTimeDeactivated { get; set; }

        [JsonPropertyName("propertyManagerID")]
        public string? PropertyManagerId { get; set; }

        [JsonPropertyName("commercialSpaceTypeID")]
        public string? CommercialSpaceTypeId { get; set; }

        [JsonPropertyName("isNonRevenue")] public string? IsNonRevenue { get; set; }

        [JsonPropertyName("nonRevenueTypeID")] public string? NonRevenueTypeId { get; set; }

        [JsonPropertyName("nonRevenueStartDate")]
        public string? NonRevenueStartDate { get; set; }

        [JsonPropertyName("isUtilityBillingEnabled")]
        public string? IsUtilityBillingEnabled { get; set; }

        [JsonPropertyName("isFromImport")] public string? IsFromImport { get; set; }

        [JsonPropertyName("importSourceKey")] public string? ImportSourceKey { get; set; }

        /// <summary>
        /// The notes and instruction fields are free text bound as received. No trimming or length
        /// limit is applied.
        /// </summary>
        [JsonPropertyName("leaseNotes")] public string? LeaseNotes { get; set; }

        [JsonPropertyName("entryInstructions")]
        public string? EntryInstructions { get; set; }

        [JsonPropertyName("vendorEntryInstructions")]
        public string? VendorEntryInstructions { get; set; }

        [JsonPropertyName("maintenanceNotes")] public string? MaintenanceNotes { get; set; }

    }

    /// <summary>
    /// Declares no members, so each credit object binds as an empty instance. Adding properties
    /// with JsonPropertyName attributes here is what makes their fields readable.
    /// </summary>
    public class LeaseRecurringCreditListEntry
    {
    }

    public class OccupantListEntry
    {
    }

    public class PetListEntry
    {
    }

    public class VehicleListEntry
    {
    }

    public class EmergencyContactListEntry
    {
    }

    /// <summary>
    /// No members, so renewal fields are skipped. A JSON array of two renewals gives a list of two
    /// empty objects.
    /// </summary>
    public class RenewalListEntry
    {
    }

    /// <summary>
    /// No members, so the fields of each bill charge are dropped during binding. Only the entry
    /// count remains.
    /// </summary>
    public class LeaseFeeBillChargeListEntry
    {
    }


}
