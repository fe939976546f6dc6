/*
 * Declares a flat set of read-write settings for one client and location, grouped by topic:
 * directories and API result strings; module, entity, role and user-defined field IDs; five-day
 * notice and renewal options; letter and email settings; mailing fee and return address options;
 * Rent Manager access values; and batch size and blank page switches. Every member is a get/set
 * property, so any holder of the interface can overwrite a value after loading. Several ID lists
 * are typed as one string, which leaves their format to whoever fills and reads them.
 */
namespace Alvinex.Core.Models.Settings
{
    /// <summary>
    /// Per-client, per-location configuration values, loaded through IIxbeTixConstantsService
    /// for one client and location pair.
    /// </summary>
    public interface IIxbeTixConstants
    {
        /// <summary>
        /// Two directory paths held as plain strings; the interface applies no check that they
        /// exist or how they end.
        /// </summary>
        string FiveDayNoticeMailJackDirectory { get; set; }
        string IxbeTixMyDocumentsDirectory { get; set; }
        /// <summary>
        /// Success and failure markers are configurable strings, so any comparison against them
        /// follows the loaded values rather than fixed literals.
        /// </summary>
        string APIResultSuccess { get; set; }
        string APIResultFailure { get; set; }
        /// <summary>
        /// User-defined field type names for residents, projects and offices, stored as strings
        /// rather than numeric IDs.
        /// </summary>
        string UDFTypeResident { get; set; }
        string UDFTypeProject { get; set; }
        string UDFTypeOffice { get; set; }
        /// <summary>
        /// Placeholder symbols are set per client and location instead of being fixed in code.
        /// </summary>
        string TextReplaceSymbolFirstName { get; set; }
        string TextReplaceSymbolName { get; set; }
        string TextReplaceSymbolTotalBalance { get; set; }
        string TextReplaceSymbolLeaseEndDate { get; set; }
        /// <summary>
        /// Module IDs are plain ints, and nothing here ties them to an enumeration or keeps them
        /// distinct from one another.
        /// </summary>
        int CollectionsModuleID { get; set; }
        int RenewalsModuleID { get; set; }
        int CreditCardsModuleID { get; set; }
        int ServiceIssuesModuleID { get; set; }
        int MilwaukeePropertiesModuleID { get; set; }
        int CorrespondenceModuleID { get; set; }
        /// <summary>
        /// Entity type codes for five record kinds, each its own int, with no uniqueness enforced
        /// between them.
        /// </summary>
        int EntityTypeSystem { get; set; }
        int EntityTypeTenant { get; set; }
        int EntityTypeProperty { get; set; }
        int EntityTypeUser { get; set; }
        int EntityTypeServiceIssue { get; set; }
        int GLAccoutTypeCreditCard { get; set; }
        int AlvinexVendorID { get; set; }
        string AccountTypeForBills { get; set; }
        string CCBillPayMethod { get; set; }
        string CCBillDefaultBankOption { get; set; }
        bool IsCCPropertyTheManagementCompany { get; set; }
        bool ChargeCCTransactionToServiceManagerGLAccounts { get; set; }
        int CCTransactionGLAccountID { get; set; }
        int MaintSupervisionGLAccountID { get; set; }
        /// <summary>
        /// IDs for six roles, each a separate int rather than a collection.
        /// </summary>
        int AdministratorRoleID { get; set; }
        int BookkeeperRoleID { get; set; }
        int ServiceManagerRoleID { get; set; }
        int ServiceTechRoleID { get; set; }
        int PropertyCoordinatorRoleID { get; set; }
        int BusinessDevelopmentRoleID { get; set; }
        /// <summary>
        /// The unassigned user list is a single string, while the fallback user is one int ID.
        /// </summary>
        string UnassignedServiceIssueUserIDs { get; set; }
        int DefaultUnAssignedUserID { get; set; }
        int RepairChargeTypeID { get; set; }
        int RentChargeTypeID { get; set; }
        int RentAssistanceChargeTypeID { get; set; }
        int RentMTMChargeTypeID { get; set; }
        /// <summary>
        /// User-defined field IDs carry the record kind they belong to as a prefix: service issue,
        /// user, property, tenant or system.
        /// </summary>
        int ServiceIssueUDFIDReviewed { get; set; }
        int ServiceIssueUDFIDType { get; set; }
        int UserUDFIDVendorID { get; set; }
        int UserUDFIDBillRate { get; set; }
        int PropertyUDFIDPropertyManagementCompanyMaintenanceRate { get; set; }
        int PropertyUDFIDMaintenanceZone { get; set; }
        int TenantUDFIDMTMRenewalDate { get; set; }
        int TenantUDFIDDelinquencyStatus { get; set; }
        int TenantUDFIDPaymentAgreementDate { get; set; }
        int TenantUDFIDPaymentAgreementAmount { get; set; }
        int SystemUDFIDFiveDayDate { get; set; }
        int TurnoverCategoryID { get; set; }
        int MaintSupervisionCategoryID { get; set; }
        /// <summary>
        /// Closed statuses come as a string of IDs plus one default int ID.
        /// </summary>
        string ClosedStatusIDs { get; set; }
        int DefaultClosedStatusID { get; set; }
        int DefaultServiceIssuePriorityID { get; set; }
        int DefaultServiceIssueStatusID { get; set; }
        int DefaultServiceIssueHistoryCategoryID { get; set; }
        int RepairInventoryItemID { get; set; }
        int ClosedWorkOrdersPerDayGoal { get; set; }
        int FiveDayTextMessageTemplateID { get; set; }
        /// <summary>
        /// Five-day amounts use decimal, the usual C# type for money, while template, category,
        /// status and GL values are ints.
        /// </summary>
        decimal FiveDayThresholdAmount { get; set; }
        int FiveDayEmailLetterTemplateID { get; set; }
        int FiveDayNoticeLetterTemplateID { get; set; }
        decimal FiveDayChargeAmountTenant { get; set; }
        decimal FiveDayChargeAmountOwner { get; set; }
        int FiveDayChargeTypeIDTenant { get; set; }
        int FiveDayInventoryItemID { get; set; }
        int FiveDayGLAccountID { get; set; }
        int FiveDayServiceIssueCategoryID { get; set; }
        int FiveDayServiceIssueStatusID { get; set; }
        int FiveDayServiceIssuePriorityID { get; set; }
        /// <summary>
        /// Due date offset counted in whole days.
        /// </summary>
        int FiveDayServiceIssueDueDateDays { get; set; }
        string FiveDayServiceIssueType { get; set; }
        int FiveDayHistoryCategoryID { get; set; }
        bool FiveDayAllowUserToChooseLetter { get; set; }
        /// <summary>
        /// Renewal notice and warning periods are whole months.
        /// </summary>
        int RenewalMonthsNotice { get; set; }
        int RenewalMonthsWarning { get; set; }
        int LeaseTermIDMTM { get; set; }
        int LetterIDLeaseRenewalForm { get; set; }
        int LetterIDMTMConversionForm { get; set; }
        /// <summary>
        /// Letter selections for collections and renewals are strings, beside single int letter IDs
        /// for specific forms.
        /// </summary>
        string LetterIDsSelectForCollections { get; set; }
        string LetterIDsSelectForRenewals { get; set; }
        int LetterIDServiceIssueInformation { get; set; }
        int LetterIDTurnoverContribution { get; set; }
        int LetterIDFundingRequest { get; set; }
        int LetterIDServiceIssueFundingRequest { get; set; }
        string AskTurnoverContribution { get; set; }
        string AskFundingRequest { get; set; }
        string AskServiceIssueContribution { get; set; }
        string DefaultCollectionsTextMessage { get; set; }
        string DefaultRenewalsTextMessage { get; set; }
        /// <summary>
        /// Five email addresses, one per area, each a string with no format check at this level.
        /// </summary>
        string EmailAddressForCollections { get; set; }
        string EmailAddressForRenewals { get; set; }
        string EmailAddressForMaintenance { get; set; }
        string EmailAddressForPFSupport { get; set; }
        string EmailAddressForOwners { get; set; }
        string MaintenanceMakeReadyActionIDs { get; set; }
        /// <summary>
        /// Service issue markups are ints, whereas the bill markup is decimal with a separate flag
        /// for percentage mode.
        /// </summary>
        int ServiceIssueMarkupOwner { get; set; }
        int ServiceIssueMarkupTenant { get; set; }
        decimal DefaultBillMarkup { get; set; }
        bool BillMarkupAsPercentage { get; set; }

        /// <summary>
        /// Mailing charge, GL account and history category IDs; MailingHistoryCategoryEnabled is a
        /// switch kept apart from the category ID.
        /// </summary>
        int MailingChargeTypeIDTenant { get; set; }
        int MailingGLAccountID { get; set; }
        int MailingGLAccountIDToBillPropertyManagementCompany { get; set; }
        int MailingHistoryCategoryID { get; set; }
        bool MailingHistoryCategoryEnabled { get; set; }

        int MailFuzeSubscriptionFeeGLAccountID { get; set; }
        int PaymentFeeGLAccountID { get; set; }
        /// <summary>
        /// Endpoints and credentials for C2M are plain strings on this settable interface, so they
        /// travel with the rest of the constants.
        /// </summary>
        string C2MRestURL { get; set; }
        string C2MBatchURL { get; set; }
        string C2MUserID { get; set; }
        string C2MPassword { get; set; }
        int C2MDefaultPaymentType { get; set; }
        int DefaultOwnerHistoryCategoryID { get; set; }

        /// <summary>
        /// Mail fee options repeat a pattern of a bool switch, an int method selector and a
        /// specific ID; the interface gives no meaning to the method values.
        /// </summary>
        bool MailFuzeCreateBillSubscriptionFee { get; set; }

        int MailFuzeSubscriptionFeePropertyMethod { get; set; }

        int MailFuzeSubscriptionFeeThisPropertyID { get; set; }

        bool MailFuzeCreateBillMailingFee { get; set; }

        int MailFuzeMailingFeePropertyMethod { get; set; }

        int MailFuzeMailingFeeThisPropertyID { get; set; }

        bool MailFuzeChargeBackOwners { get; set; }

        int MailFuzeChargeBackOwnersMethod { get; set; }

        bool MailFuzeChargeBackOwnersMarkup { get; set; }

        int MailFuzeChargeBackOwnersMarkupMethod { get; set; }

        /// <summary>
        /// Markup amount and percent are double, unlike the decimal amounts above; C# has no
        /// implicit conversion between double and decimal, so mixing them needs an explicit cast.
        /// Each value has its own Enabled flag.
        /// </summary>
        double MailFuzeChargeBackOwnersMarkupAmount { get; set; }

        bool MailFuzeChargeBackOwnersMarkupAmountEnabled { get; set; }

        double MailFuzeChargeBackOwnersMarkupPercent { get; set; }

        bool MailFuzeChargeBackOwnersMarkupPercentEnabled { get; set; }

        /// <summary>
        /// Owner invoice and owner bill each pair a bool switch with a charge type or vendor
        /// setting.
        /// </summary>
        bool MailFuzeCreateOwnerInvoice { get; set; }

        int MailFuzeOwnerInvoiceChargeTypeID { get; set; }

        bool MailFuzeCreateOwnerBill { get; set; }

        int MailFuzeOwnerBillVendorMethod { get; set; }

        int MailFuzeOwnerBillThisVendorID { get; set; }

        bool MailFuzeChargeTenants { get; set; }

        /// <summary>
        /// Return address settings repeat the same four fields (method, property, property address
        /// type, recipient address type) for the default, ManageAmerica and Rentvine mass letter
        /// cases.
        /// </summary>
        int MailFuzeReturnAddressMethod { get; set; }

        int MailFuzeReturnAddressThisProperty { get; set; }

        int MailFuzeReturnAddressThisPropertyAddressType { get; set; }

        int MailFuzeReturnAddressRecipientAddressType { get; set; }

        int MailFuzeReturnAddressManageAmericaMethod { get; set; }

        int MailFuzeReturnAddressManageAmericaThisProperty { get; set; }

        int MailFuzeReturnAddressManageAmericaThisPropertyAddressType { get; set; }

        int MailFuzeReturnAddressManageAmericaRecipientAddressType { get; set; }

        int MailFuzeReturnAddressRentvineMassLetterMethod { get; set; }

        int MailFuzeReturnAddressRentvineMassLetterThisProperty { get; set; }

        int MailFuzeReturnAddressRentvineMassLetterThisPropertyAddressType { get; set; }

        int MailFuzeReturnAddressRentvineMassLetterRecipientAddressType { get; set; }

        /// <summary>
        /// Rent Manager access values prefixed Alvinex: URL, location, user ID, password and
        /// property ID, with a mail charge type between them.
        /// </summary>
        string AlvinexRentManagerRestURL { get; set; }

        int AlvinexRentManagerLocationID { get; set; }

        string AlvinexRentManagerUserID { get; set; }

        string AlvinexRentManagerPassword { get; set; }

        int AlvinexMailChargeTypeID { get; set; }

        int AlvinexRentManagerPropertyID { get; set; }

        /// <summary>
        /// Setup and monthly fee charge type IDs, followed by the partner token string.
        /// </summary>
        int MailFuzeSetupFeeChargeTypeID { get; set; }

        int MailFuzeMonthlyFeeChargeTypeID { get; set; }
        string RentManagerPartnerToken { get; set; }

        /// <summary>
        /// Confidence threshold held as double, with no range constrained here.
        /// </summary>
        double PopDocConfidenceThreshold { get; set; }

        bool MaulFuzeCostCodesEnabled { get; set; }

        /// <summary>
        /// Five batch size controls from XL down to XS, each an int with no ordering enforced
        /// between them.
        /// </summary>
        int MailFuzeBatchSizeControlXL { get; set; }

        int MailFuzeBatchSizeControlLG { get; set; }

        int MailFuzeBatchSizeControlMD { get; set; }

        int MailFuzeBatchSizeControlSM { get; set; }

        int MailFuzeBatchSizeControlXS { get; set; }

        /// <summary>
        /// Blank page switches for odd page padding, watermarking and preview, then a document
        /// dimension switch.
        /// </summary>
        bool BlankPagePaddingForOddNumberedDocumentEnabled { get; set; }

        bool BlankPageWatermarkEnabled { get; set; }

        bool BlankPageShowInPreviewEnabled { get; set; }

        bool MailFuzeFixDocumentDimensions { get; set; }
    }
}
