/*
 * Holds one instance's worth of configuration as a block of public string codes followed by
 * public, settable, typed properties, most of which carry the name of a code minus its
 * ConstantCode prefix. The class has no methods, so nothing here links a code to its property,
 * converts text to a number or flag, or fills anything in; code outside the class must assign each
 * property. Properties with no initializer start at their type's default (0, false or null), while
 * the groups near the end carry built-in defaults that any holder can still overwrite, because
 * every property has a public setter.
 */
using Alvinex.Core.Models.Settings;

namespace Alvinex.Core.Models.Settings
{
    public  class CoreIxbeTixConstants : IIxbeTixConstants
    {
        /// <summary>
        /// Each code is a C# const, so the compiler copies its value into every assembly that
        /// references it; after a code is changed here, other assemblies keep the old text until
        /// they are rebuilt. The code is text even when its property is not: AlvinexVendorID is an
        /// int, so turning the stored text into a number is the job of whatever loads these
        /// settings.
        /// </summary>
        public const string ConstantCodeAlvinexVendorID = "VENDEFFMC";
        public const string ConstantCodeAccountTypeForBills = "BLACCTTYP";
        public const string ConstantCodeCCBillPayMethod = "CCBLPYMETH";
        public const string ConstantCodeCCBillDefaultBankOption = "CCBLDFBK";
        /// <summary>
        /// This code and the next pair with bool properties, so whatever loads them must map the
        /// stored value onto true or false. If a flag is never assigned, it reads false.
        /// </summary>
        public const string ConstantCodeIsCCPropertyTheManagementCompany = "CCPRISMGMT";
        public const string ConstantCodeChargeCCTransactionToServiceManagerGLAccounts = "CCGLISSMCT";
        public const string ConstantCodeCCTransactionGLAccountID = "CCGLACCONT";
        public const string ConstantCodeMaintSupervisionGLAccountID = "MAINTSUPGL";

        /// <summary>
        /// Role settings are int IDs with no initializer. Until they are assigned they read 0, so
        /// an unset role cannot be told apart from a role whose ID really is 0.
        /// </summary>
        public const string ConstantCodeAdministratorRoleID = "RLADMIN";
        public const string ConstantCodeBookkeeperRoleID = "RLBKKEEP";
        public const string ConstantCodeServiceManagerRoleID = "RLSRVMGR";
        public const string ConstantCodeServiceTechRoleID = "RLSRVTCH";
        public const string ConstantCodePropertyCoordinatorRoleID = "RLPROPCOOR";
        public const string ConstantCodeBusinessDevelopmentRoleID = "RLBUSDEV";
        /// <summary>
        /// The plural code pairs with a string property, UnassignedServiceIssueUserIDs, so one
        /// setting can hold several IDs in one text value; nothing here splits or checks that text.
        /// The singular default on the next line pairs with an int property spelled
        /// DefaultUnAssignedUserID, with a capital A that the code name lacks.
        /// </summary>
        public const string ConstantCodeUnassignedServiceIssueUserIDs = "USUNASSIGN";
        public const string ConstantCodeDefaultUnassignedUserID = "USUNASSNDF";

        /// <summary>
        /// Charge type IDs map onto int properties of the same names; the three rent variants are
        /// separate settings, and nothing requires them to differ.
        /// </summary>
        public const string ConstantCodeRepairChargeTypeID = "CHGREPAIR";
        public const string ConstantCodeRentChargeTypeID = "CTIDRC";
        public const string ConstantCodeRentAssistanceChargeTypeID = "CTIDRCASST";
        public const string ConstantCodeRentMTMChargeTypeID = "CTIDRCMTM";

        /// <summary>
        /// User-defined field IDs come in five prefixes: ServiceIssue, User, Property, Tenant and
        /// System. These are the same five names as the EntityType properties at the end of the
        /// class, though nothing in this class ties a field ID to an entity type.
        /// </summary>
        public const string ConstantCodeServiceIssueUDFIDReviewed = "UDFSIRVD";
        public const string ConstantCodeServiceIssueUDFIDType = "UDFSITYPE";
        public const string ConstantCodeUserUDFIDVendorID = "UDFUSVNDID";
        public const string ConstantCodeUserUDFIDBillRate = "UDFUSBLRTE";
        public const string ConstantCodePropertyUDFIDPropertyManagementCompanyMaintenanceRate = "UDFPROPAMR";
        public const string ConstantCodePropertyUDFIDMaintenanceZone = "UDFPROPMZ";
        public const string ConstantCodeTenantUDFIDMTMRenewalDate = "UDFTNMTMRN";
        public const string ConstantCodeTenantUDFIDDelinquencyStatus = "UDFTNDELST";
        public const string ConstantCodeTenantUDFIDPaymentAgreementDate = "UDFTNPADTE";
        public const string ConstantCodeTenantUDFIDPaymentAgreementAmount = "UDFTNPAAMT";
        public const string ConstantCodeSystemUDFIDFiveDayDate = "UDFSYSFVDT";

        public const string ConstantCodeTurnoverCategoryID = "CATIDTURN";
        /// <summary>
        /// This code pairs with the property MaintSupervisionCategoryID, not with a property
        /// spelled out like the code, so searching for the full name finds only the code.
        /// </summary>
        public const string ConstantCodeMaintenanceSupervisionCategoryID = "CATIDMNSUP";

        /// <summary>
        /// Same pattern as the unassigned-user pair: the plural code pairs with a string
        /// (ClosedStatusIDs) that can list several statuses, and the default that follows pairs
        /// with a single int.
        /// </summary>
        public const string ConstantCodeClosedStatusIDs = "STIDCLOSED";
        public const string ConstantCodeDefaultClosedStatusID = "STIDDEFCLS";
        public const string ConstantCodeDefaultServiceIssueStatusID = "SISTATUSDF";
        public const string ConstantCodeDefaultServiceIssuePriorityID = "SIPRIORTDF";
        public const string ConstantCodeDefaultServiceIssueHistoryCategoryID = "SIHISTCATR";

        public const string ConstantCodeRepairInventoryItemID = "INVITRPR";
        /// <summary>
        /// Pairs with an int property, so a goal here is a whole number of work orders; fractional
        /// values cannot be stored.
        /// </summary>
        public const string ConstantCodeClosedWorkOrdersPerDayGoal = "CLWODYGOAL";

        /// <summary>
        /// Codes that start with a digit are still ordinary strings. The five-day group mixes
        /// property types: amounts are decimal, IDs and the due-date day count are int, the service
        /// issue type is a string and the letter choice is a bool, so each needs its own conversion
        /// when loaded.
        /// </summary>
        public const string ConstantCodeFiveDayTextMessageTemplateID = "5DYTXTTMP";
        public const string ConstantCodeFiveDayThresholdAmount = "5DYTHRAMT";
        public const string ConstantCodeFiveDayEmailLetterTemplateID = "5DYEMLTTMP";
        public const string ConstantCodeFiveDayNoticeLetterTemplateID = "5DYNOTTMP";
        public const string ConstantCodeFiveDayChargeAmountTenant = "5DYCHGAMT";
        public const string ConstantCodeFiveDayChargeAmountOwner = "5DYCHGAMO";
        public const string ConstantCodeFiveDayChargeTypeIDTenant = "5DYCHGTYP";
        public const string ConstantCodeFiveDayInventoryItemID = "5DYINVITEM";
        public const string ConstantCodeFiveDayGLAccountID = "5DYGLACCT";
        public const string ConstantCodeFiveDayServiceIssueCategoryID = "5DYSICAT";
        public const string ConstantCodeFiveDayServiceIssueStatusID = "5DYSISTAT";
        public const string ConstantCodeFiveDayServiceIssuePriorityID = "5DYSIPRIOR";
        public const string ConstantCodeFiveDayServiceIssueDueDateDays = "5DYSIDDDAY";
        public const string ConstantCodeFiveDayServiceIssueType = "5DYSITYPE";
        public const string ConstantCodeFiveDayHistoryCategoryID = "5DYHSTCAT";
        public const string ConstantCodeFiveDayAllowUserToChooseLetter = "5DYCHOSLTR";

        /// <summary>
        /// Both renewal settings are int month counts. Nothing here orders them, so a notice value
        /// larger than the warning value is not rejected.
        /// </summary>
        public const string ConstantCodeRenewalMonthsNotice = "RNWMTHNTC";
        public const string ConstantCodeRenewalMonthsWarning = "RNWMTHWARN";
        public const string ConstantCodeLeaseTermIDMTM = "LSTRMIDMTM";
        public const string ConstantCodeLetterIDLeaseRenewalForm = "LTRIDLSERN";
        public const string ConstantCodeLetterIDMTMConversionForm = "LTRIDMTMCN";

        /// <summary>
        /// Both plural letter codes pair with string properties that can carry more than one letter
        /// ID; the single-letter codes after them pair with ints.
        /// </summary>
        public const string ConstantCodeLetterIDsSelectForCollections = "LTRIDSELCL";
        public const string ConstantCodeLetterIDsSelectForRenewals = "LTRIDSELRN";
        public const string ConstantCodeLetterIDServiceIssueInformation = "LTRIDSIINF";
        public const string ConstantCodeLetterIDTurnoverContribution = "LTRIDUNTTO";
        public const string ConstantCodeLetterIDFundingRequest = "LTRIDOWNFD";
        public const string ConstantCodeLetterIDServiceIssueFundingRequest = "LTRIDSIFND";

        /// <summary>
        /// These pair with string properties (AskTurnoverContribution and the two after it), not
        /// with numbers or flags, so any numeric or yes/no reading is left to the code that uses
        /// them.
        /// </summary>
        public const string ConstantCodeAskTurnoverContribution = "ASKUNTOAMT";
        public const string ConstantCodeAskFundingRequest = "ASKOWNFUND";
        public const string ConstantCodeAskServiceIssueContribution = "ASKSIAMUNT";

        /// <summary>
        /// Message texts and e-mail addresses are plain strings with no format check here; an unset
        /// one is null rather than empty.
        /// </summary>
        public const string ConstantCodeDefaultCollectionsTextMessage = "TXMCOLLECT";
        public const string ConstantCodeDefaultRenewalsTextMessage = "TXMRENEWAL";
        public const string ConstantCodeEmailAddressForCollections = "EMLCOLLECT";
        public const string ConstantCodeEmailAddressForRenewals = "EMLRENEWAL";
        public const string ConstantCodeEmailAddressforMaintenance = "EMLMAINT";
        public const string ConstantCodeEmailAddressForPFSupport = "EMLPFSPPRT";
        public const string ConstantCodeEmailAddressForOwners = "EMLOWNERS";

        /// <summary>
        /// Another multi-ID setting held as one string, MaintenanceMakeReadyActionIDs, with no
        /// parsing in this class.
        /// </summary>
        public const string ConstantCodeMaintenanceMakeReadyActionIDs = "MRMNTACTID";

        /// <summary>
        /// The owner and tenant service issue markups are int properties, but the default bill
        /// markup that follows is decimal, so the two markup kinds cannot be assigned to each other
        /// without a conversion.
        /// </summary>
        public const string ConstantCodeServiceIssueMarkupOwner = "SIMRKUPOWN";
        public const string ConstantCodeServiceIssueMarkupTenant = "SIMRKUPTNT";
        public const string ConstantCodeDefaultBillMarkup = "BLMARKUP";
        /// <summary>
        /// The markup value and this flag are separate settings, so a stored markup such as 10 has
        /// no unit on its own; it must be read together with the bool that pairs with this code.
        /// </summary>
        public const string ConstantCodeBillMarkupAsPercentage = "BLMKUPPERC";        

        public const string ConstantCodeMailingChargeTypeIDTenant = "MAILCHGTYP";
        public const string ConstantCodeMailingGLAccountID = "MAILGLACCT";
        public const string ConstantCodeMailingGLAccountIDToBillPropertyManagementCompany = "MAILGLPRMG";
        public const string ConstantCodeMailingHistoryCategoryID = "MAILHSTCAT";
        /// <summary>
        /// The mailing history category has both an int ID and a bool enabled flag. An unset flag
        /// reads false, and the ID is still present either way.
        /// </summary>
        public const string ConstantCodeMailingHistoryCategoryEnabled = "MAILHSTCTE";
        public const string ConstantCodeMailFuzeSubscriptionFeeGLAccountID = "MLFZESUBGL";
        public const string ConstantCodePaymentFeeGLAccountID = "EFFPMTFEGL";
        public const string ConstantCodeDefaultOwnerHistoryCategoryID = "OWNRHSTCAT";

        /// <summary>
        /// The abbreviated batch URL code pairs with the property C2MBatchURL. The connection
        /// settings are strings, while the default payment type is an int.
        /// </summary>
        public const string ConstantCodeC2MRestURL = "C2MRESTURL";
        public const string ConstantCodeC2MBTCHURL = "C2MBTCHURL";
        public const string ConstantCodeC2MUserID = "C2MUSERID";
        public const string ConstantCodeC2MPassword = "C2MPWD";
        public const string ConstantCodeC2MDefaultPaymentType = "C2MDFPMTTP";

        /// <summary>
        /// The properties for this group sit lower down under their own heading, after the
        /// return-address properties, rather than in the same order as these codes.
        /// </summary>
        public const string ConstantCodeAlvinexRentManagerRestURL = "EFFRESTURL";
        public const string ConstantCodeAlvinexRentManagerLocationID = "EFFLOC";
        public const string ConstantCodeAlvinexRentManagerUserID = "EFFRMUID";
        public const string ConstantCodeAlvinexRentManagerPassword = "EFFRMPWD";
        public const string ConstantCodeAlvinexMailChargeTypeID = "EFFMLCHTYP";
        public const string ConstantCodeAlvinexRentManagerPropertyID = "EFFMLPROP";
        public const string ConstantCodeMailFuzeSetupFeeChargeTypeID = "MFSTPCHTYP";
        public const string ConstantCodeMailFuzeMonthlyFeeChargeTypeID = "MFMNTCHTYP";
        public const string ConstantCodeRentManagerPartnerToken = "RMPTRTOKEN";
        
        public const string ConstantCodeAlvinexContactPermissionsUDFID = "UIDCTPERMS";
        public const string ConstantCodeMailFuzeCreateBillSubscriptionFee = "MLFZCBSUBR";
        public const string ConstantCodeMailFuzeSubscriptionFeePropertyMethod = "MFCBSBPRBL";
        public const string ConstantCodeMailFuzeSubscriptionFeeThisPropertyID = "MFPROPBLSB";
        public const string ConstantCodeMailFuzeCreateBillMailingFee = "MLFZCBMAIL";
        public const string ConstantCodeMailFuzeGroupByPropertyCostCode = "MLFZGBPCC";
        public const string ConstantCodeMailFuzeMailingFeePropertyMethod = "MFCBMLPRBL";
        public const string ConstantCodeMailFuzeMailingFeeThisPropertyID = "MFPROPBLML";
        /// <summary>
        /// Owner charge-back has an on/off flag and a separate int method; an unset method reads 0
        /// even when the flag is true.
        /// </summary>
        public const string ConstantCodeMailFuzeChargeBackOwners = "MLFZOWNBLG";
        public const string ConstantCodeMailFuzeChargeBackOwnersMethod = "MLFZOWNCBM";
        public const string ConstantCodeMailFuzeCreateOwnerInvoice = "MFOBCRINVC";
        public const string ConstantCodeMailFuzeOwnerInvoiceChargeTypeID = "MFOBINVCTP";
        public const string ConstantCodeMailFuzeCreateOwnerBill = "MFOBCRBILL";
        public const string ConstantCodeMailFuzeOwnerBillVendorMethod = "MFCBSBVNBL";
        public const string ConstantCodeMailFuzeOwnerBillThisVendorID = "MFVENDBLOW";
        public const string ConstantCodeMailFuzeChargeTenants = "MLFZCHGTNT";
        /// <summary>
        /// The owner markup has an on/off flag, an int method, and an amount and a percent that
        /// each have their own enabled flag. Both enabled flags can be true at once, since nothing
        /// in the class makes them exclusive.
        /// </summary>
        public const string ConstantCodeMailFuzeChargeBackOwnersMarkup = "MLFZOWNMU";
        public const string ConstantCodeMailFuzeChargeBackOwnersMarkupMethod = "MLFZOWNMUM";
        public const string ConstantCodeMailFuzeChargeBackOwnersMarkupAmount = "MLFZOWNMA";
        public const string ConstantCodeMailFuzeChargeBackOwnersMarkupAmountEnabled = "MLFZOWNMAE";
        public const string ConstantCodeMailFuzeChargeBackOwnersMarkupPercent = "MLFZOWNMP";
        public const string ConstantCodeMailFuzeChargeBackOwnersMarkupPercentEnabled = "MLFZOWNMPE";
        /// <summary>
        /// Return-address settings come in sets of four: a method, a property, that property's
        /// address type and the recipient's address type. There is one set for default mailing and
        /// one each for the ManageAmerica and RentvineMassLetter variants. The codes for the last
        /// two variants are 12 and 14 characters long, longer than the ten-or-fewer of most other
        /// codes.
        /// </summary>
        public const string ConstantCodeMailFuzeReturnAddressMethod = "MFRAOPTION";
        public const string ConstantCodeMailFuzeReturnAddressThisProperty = "MFRATPPROP";
        public const string ConstantCodeMailFuzeReturnAddressThisPropertyAddressType = "MFRATPADTY";
        public const string ConstantCodeMailFuzeReturnAddressRecipientAddressType = "MFRARCADTY";
        public const string ConstantCodeMailFuzeReturnAddressManageAmericaMethod = "MFRAMAOPTION";
        public const string ConstantCodeMailFuzeReturnAddressManageAmericaThisProperty = "MFRAMATPPROP";
        public const string ConstantCodeMailFuzeReturnAddressManageAmericaThisPropertyAddressType = "MFRAMATPADTY";
        public const string ConstantCodeMailFuzeReturnAddressManageAmericaRecipientAddressType = "MFRAMARCADTY";
        public const string ConstantCodeMailFuzeReturnAddressRentvineMassLetterMethod = "MFRARVMLOPTION";
        public const string ConstantCodeMailFuzeReturnAddressRentvineMassLetterThisProperty = "MFRARVMLTPPROP";
        public const string ConstantCodeMailFuzeReturnAddressRentvineMassLetterThisPropertyAddressType = "MFRARVMLTPADTY";
        public const string ConstantCodeMailFuzeReturnAddressRentvineMassLetterRecipientAddressType = "MFRARVMLRCADTY";
        /// <summary>
        /// This code pairs with the property MaulFuzeCostCodesEnabled, spelled that way, so a
        /// search for the code's own spelling will not find the property.
        /// </summary>
        public const string ConstantCodeMailFuzeCostCodesEnabled = "MLFZCCE";
        /// <summary>
        /// There are five batch size settings, XL through XS, each an int. Nothing here makes them
        /// descend by size or keeps them above zero, and each reads 0 until assigned.
        /// </summary>
        public const string ConstantCodeMailFuzeBatchSizeControlXL = "MLFZBC_XL";
        public const string ConstantCodeMailFuzeBatchSizeControlLG = "MLFZBC_LG";
        public const string ConstantCodeMailFuzeBatchSizeControlMD = "MLFZBC_MD";
        public const string ConstantCodeMailFuzeBatchSizeControlSM = "MLFZBC_SM";
        public const string ConstantCodeMailFuzeBatchSizeControlXS = "MLFZBC_XS";
        
        /// <summary>
        /// The watermark and preview codes pair with properties whose names end in Enabled
        /// (BlankPageWatermarkEnabled, BlankPageShowInPreviewEnabled), unlike the code names.
        /// </summary>
        public const string ConstantCodeBlankPagePaddingForOddNumberedDocumentEnabled = "BPPFONDE";
        public const string ConstantCodeBlankPageWatermark = "BPPWME";
        public const string ConstantCodeBlankPageShowInPreview = "BPPSIPE";
        public const string ConstantCodeMailFuzeFixDocumentDimensions = "MLFZFDD";


        /// <summary>
        /// The mapped properties start here. They are grouped roughly like the codes above, but the
        /// declaration order differs in places, so match codes to properties by name and not by
        /// position.
        /// </summary>
        public int AlvinexVendorID { get; set; }
        public string AccountTypeForBills { get; set; }
        public string CCBillPayMethod { get; set; }
        public string CCBillDefaultBankOption { get; set; }
        /// <summary>
        /// Bools from here on read false until set. A false flag therefore cannot show whether the
        /// setting was switched off or never loaded.
        /// </summary>
        public bool IsCCPropertyTheManagementCompany { get; set; }
        public bool ChargeCCTransactionToServiceManagerGLAccounts { get; set; }
        public int CCTransactionGLAccountID { get; set; }
        public int MaintSupervisionGLAccountID { get; set; }

        public int AdministratorRoleID { get; set; }
        public int BookkeeperRoleID { get; set; }
        public int ServiceManagerRoleID { get; set; }
        public int ServiceTechRoleID { get; set; }
        public int PropertyCoordinatorRoleID { get; set; }
        public int BusinessDevelopmentRoleID { get; set; }
        public string UnassignedServiceIssueUserIDs { get; set; }
        /// <summary>
        /// The name here has a capital A (UnAssigned), which the matching code name lacks.
        /// </summary>
        public int DefaultUnAssignedUserID { get; set; }

        public int RepairChargeTypeID { get; set; }
        public int RentChargeTypeID { get; set; }
        public int RentAssistanceChargeTypeID { get; set; }
        public int RentMTMChargeTypeID { get; set; }

        public int ServiceIssueUDFIDReviewed { get; set; }
        public int ServiceIssueUDFIDType { get; set; }
        public int UserUDFIDVendorID { get; set; }
        public int UserUDFIDBillRate { get; set; }
        public int PropertyUDFIDPropertyManagementCompanyMaintenanceRate { get; set; }
        public int PropertyUDFIDMaintenanceZone { get; set; }
        public int TenantUDFIDMTMRenewalDate { get; set; }
        public int TenantUDFIDDelinquencyStatus { get; set; }
        public int TenantUDFIDPaymentAgreementDate { get; set; }
        public int TenantUDFIDPaymentAgreementAmount { get; set; }
        public int SystemUDFIDFiveDayDate { get; set; }

        public int TurnoverCategoryID { get; set; }
        public int MaintSupervisionCategoryID { get; set; }

        /// <summary>
        /// This is a string because it can hold several closed status IDs. Code that checks whether
        /// a status is closed must parse this text, and if the setting was never loaded the value
        /// is null.
        /// </summary>
        public string ClosedStatusIDs { get; set; }
        public int DefaultClosedStatusID { get; set; }
        public int DefaultServiceIssuePriorityID { get; set; }
        public int DefaultServiceIssueStatusID { get; set; }
        public int DefaultServiceIssueHistoryCategoryID { get; set; }

        public int RepairInventoryItemID { get; set; }
        public int ClosedWorkOrdersPerDayGoal { get; set; }

        public int FiveDayTextMessageTemplateID { get; set; }
        /// <summary>
        /// The five-day money values are decimal, so an amount like 12.50 is held exactly. C# has
        /// no implicit conversion between decimal and double, so mixing these with the double
        /// markup settings below needs an explicit cast.
        /// </summary>
        public decimal FiveDayThresholdAmount { get; set; }
        public int FiveDayEmailLetterTemplateID { get; set; }
        public int FiveDayNoticeLetterTemplateID { get; set; }
        public decimal FiveDayChargeAmountTenant { get; set; }
        public decimal FiveDayChargeAmountOwner { get; set; }
        public int FiveDayChargeTypeIDTenant { get; set; }
        public int FiveDayInventoryItemID { get; set; }
        public int FiveDayGLAccountID { get; set; }
        public int FiveDayServiceIssueCategoryID { get; set; }
        public int FiveDayServiceIssueStatusID { get; set; }
        public int FiveDayServiceIssuePriorityID { get; set; }
        public int FiveDayServiceIssueDueDateDays { get; set; }
        /// <summary>
        /// The five-day service issue type is a string, while the service issue type field ID above
        /// is an int, so the two cannot be compared directly.
        /// </summary>
        public string  FiveDayServiceIssueType { get; set; }
        public int FiveDayHistoryCategoryID { get; set; }
        public bool FiveDayAllowUserToChooseLetter { get; set; }

        /// <summary>
        /// Both renewal settings are month counts; read together with LeaseTermIDMTM, all three
        /// default to 0 until they are loaded.
        /// </summary>
        public int RenewalMonthsNotice { get; set; }
        public int RenewalMonthsWarning { get; set; }
        public int LeaseTermIDMTM { get; set; }
        public int LetterIDLeaseRenewalForm { get; set; }
        public int LetterIDMTMConversionForm { get; set; }

        public string LetterIDsSelectForCollections { get; set; }
        public string LetterIDsSelectForRenewals { get; set; }
        public int LetterIDServiceIssueInformation { get; set; }
        public int LetterIDTurnoverContribution { get; set; }
        public int LetterIDFundingRequest { get; set; }
        public int LetterIDServiceIssueFundingRequest { get; set; }

        /// <summary>
        /// These three are strings, even though the letters they sit beside are int IDs.
        /// </summary>
        public string AskTurnoverContribution { get; set; }
        public string AskFundingRequest { get; set; }
        public string AskServiceIssueContribution { get; set; }

        public string DefaultCollectionsTextMessage { get; set; }
        public string DefaultRenewalsTextMessage { get; set; }
        public string EmailAddressForCollections { get; set; }
        public string EmailAddressForRenewals { get; set; }
        public string EmailAddressForMaintenance { get; set; }
        public string EmailAddressForPFSupport { get; set; }
        public string EmailAddressForOwners { get; set; }

        public string MaintenanceMakeReadyActionIDs { get; set; }

        public int ServiceIssueMarkupOwner { get; set; }
        public int ServiceIssueMarkupTenant { get; set; }
        /// <summary>
        /// This is decimal, unlike the int service issue markups just above; a fractional markup
        /// such as 2.5 survives here but could not be stored in those.
        /// </summary>
        public decimal DefaultBillMarkup { get; set; }
        public bool BillMarkupAsPercentage { get; set; }

        public int MailingChargeTypeIDTenant { get; set; }
        public int MailingGLAccountID { get; set; }
        public int MailingGLAccountIDToBillPropertyManagementCompany { get; set; }

        public int MailingHistoryCategoryID { get; set; }
        public bool MailingHistoryCategoryEnabled { get; set; }
        public int MailFuzeSubscriptionFeeGLAccountID { get; set; }
        public int PaymentFeeGLAccountID { get; set; }

        public string C2MRestURL { get; set; }
        public string C2MBatchURL { get; set; }
        public string C2MUserID { get; set; }
        public string C2MPassword { get; set; }
        public int C2MDefaultPaymentType { get; set; }
        public int DefaultOwnerHistoryCategoryID { get; set; }

        public bool MailFuzeCreateBillSubscriptionFee { get; set; }
        /// <summary>
        /// An int method selector paired with a property ID. The class does not check that the ID
        /// is set when the method would need it; both read 0 by default.
        /// </summary>
        public int MailFuzeSubscriptionFeePropertyMethod { get; set; }
        public int MailFuzeSubscriptionFeeThisPropertyID { get; set; }
        public bool MailFuzeCreateBillMailingFee { get; set; }
        public bool MailFuzeGroupByPropertyCostCode { get; set; }
        public int MailFuzeMailingFeePropertyMethod { get; set; }
        public int MailFuzeMailingFeeThisPropertyID { get; set; }
        public bool MailFuzeChargeBackOwners { get; set; }
        public int MailFuzeChargeBackOwnersMethod { get; set; }

        public bool MailFuzeChargeBackOwnersMarkup { get; set; }
        public int MailFuzeChargeBackOwnersMarkupMethod { get; set; }
        /// <summary>
        /// The owner markup amount and percent are double, so values like 0.1 are binary
        /// approximations; the bool beside each one switches it on or off independently.
        /// </summary>
        public double MailFuzeChargeBackOwnersMarkupAmount { get; set; }
        public bool  MailFuzeChargeBackOwnersMarkupAmountEnabled { get; set; }
        public double MailFuzeChargeBackOwnersMarkupPercent { get; set; }
        public bool  MailFuzeChargeBackOwnersMarkupPercentEnabled { get; set; }
        public bool MailFuzeCreateOwnerInvoice { get; set; }
        public int MailFuzeOwnerInvoiceChargeTypeID { get; set; }
        public bool MailFuzeCreateOwnerBill { get; set; }
        public int MailFuzeOwnerBillVendorMethod { get; set; }
        public int MailFuzeOwnerBillThisVendorID { get; set; }
        public bool MailFuzeChargeTenants { get; set; }
        /// <summary>
        /// These are the properties for the three return-address sets, in the same order as their
        /// codes: method, property, property address type, recipient address type.
        /// </summary>
        public int MailFuzeReturnAddressMethod { get; set; }
        public int MailFuzeReturnAddressThisProperty { get; set; }
        public int MailFuzeReturnAddressThisPropertyAddressType { get; set; }
        public int MailFuzeReturnAddressRecipientAddressType { get; set; }
        public int MailFuzeReturnAddressManageAmericaMethod { get; set; }
        public int MailFuzeReturnAddressManageAmericaThisProperty { get; set; }
        public int MailFuzeReturnAddressManageAmericaThisPropertyAddressType { get; set; }
        public int MailFuzeReturnAddressManageAmericaRecipientAddressType { get; set; } 
        public int MailFuzeReturnAddressRentvineMassLetterMethod { get; set; }
        public int MailFuzeReturnAddressRentvineMassLetterThisProperty { get; set; }
        public int MailFuzeReturnAddressRentvineMassLetterThisPropertyAddressType { get; set; }
        public int MailFuzeReturnAddressRentvineMassLetterRecipientAddressType { get; set; }

        ////////////////////////////
        // Alvinex Rent Manager Constants
        public string AlvinexRentManagerRestURL { get; set; }
        /// <summary>
        /// Location and property IDs in this group are ints, while the URL, user, password and
        /// partner token are strings.
        /// </summary>
        public int AlvinexRentManagerLocationID { get; set; }
        public string AlvinexRentManagerUserID { get; set; }
        public string AlvinexRentManagerPassword { get; set; }
        public int AlvinexMailChargeTypeID { get; set; }
        public int AlvinexRentManagerPropertyID { get; set; }
        public int MailFuzeSetupFeeChargeTypeID { get; set; }
        public int MailFuzeMonthlyFeeChargeTypeID { get; set; }
        public string RentManagerPartnerToken { get; set; }

        // Alvinex Stand-Alone Configuration Variables
        public double PopDocConfidenceThreshold { get; set; }

        //////////////////////////
        // DMS Mail Configurations

        public bool MaulFuzeCostCodesEnabled { get; set; }
        public int MailFuzeBatchSizeControlXL { get; set; }
        public int MailFuzeBatchSizeControlLG { get; set; }
        public int MailFuzeBatchSizeControlMD { get; set; }
        public int MailFuzeBatchSizeControlSM { get; set; }
        public int MailFuzeBatchSizeControlXS { get; set; }
        /// <summary>
        /// The blank-page settings are plain bools that read false until loaded, so padding,
        /// watermark and preview are all off by default.
        /// </summary>
        public bool BlankPagePaddingForOddNumberedDocumentEnabled { get; set; }
        public bool BlankPageWatermarkEnabled { get; set; }
        public bool BlankPageShowInPreviewEnabled { get; set; }
        public bool MailFuzeFixDocumentDimensions { get; set; }

        /// <summary>
        /// Both directory defaults are verbatim strings that begin and end with a backslash, so
        /// they are relative pieces. Appended to a root such as D:\Root, the first gives
        /// D:\Root\IxbeTix\Pay or Quit Notices\, and a file name can then be added directly without
        /// another separator.
        /// </summary>
        public string FiveDayNoticeMailJackDirectory { get; set; } = @"\IxbeTix\Pay or Quit Notices\";
        public string IxbeTixMyDocumentsDirectory { get; set; } = @"\IxbeTix\";

        /// <summary>
        /// These are settable properties, not consts, so one instance can hold different result
        /// texts from another. Code that compares against the literal word instead of reading the
        /// property would stop matching if a default were changed.
        /// </summary>
        public string APIResultSuccess { get; set; } = "Success";
        public string APIResultFailure { get; set; } = "Failure";

        /// <summary>
        /// The three UDF type names are plain text defaults. A comparison against them depends on
        /// using the same case and spelling.
        /// </summary>
        public string UDFTypeResident { get; set; } = "Resident";
        public string UDFTypeProject { get; set; } = "Project";
        public string UDFTypeOffice { get; set; } = "Office";

        /// <summary>
        /// Each token includes its braces. Template text has to use exactly the same spelling, case
        /// included, for a plain string search to find and replace it; for example, {fn} would not
        /// match {FN}.
        /// </summary>
        public string TextReplaceSymbolFirstName { get; set; } = "{FN}";
        public string TextReplaceSymbolName { get; set; } = "{NAME}";
        public string TextReplaceSymbolTotalBalance { get; set; } = "{TOTBAL}";
        public string TextReplaceSymbolLeaseEndDate { get; set; } = "{LEASEENDDATE}";

        /// <summary>
        /// Module IDs default to 1 through 6 in declaration order. Because they are settable ints
        /// and not an enum, reassigning one could give two modules the same ID, and nothing here
        /// prevents that.
        /// </summary>
        public int CollectionsModuleID { get; set; } = 1;
        public int RenewalsModuleID { get; set; } = 2;
        public int CreditCardsModuleID { get; set; } = 3;
        public int ServiceIssuesModuleID { get; set; } = 4;
        public int MilwaukeePropertiesModuleID { get; set; } = 5;
        public int CorrespondenceModuleID { get; set; } = 6;

        /// <summary>
        /// The entity type defaults are not sequential (192, 1, 3, 10, 22), so none can be worked
        /// out from its position; each has to be kept as given.
        /// </summary>
        public int EntityTypeSystem { get; set; } = 192;
        public int EntityTypeTenant { get; set; } = 1;
        public int EntityTypeProperty { get; set; } = 3;
        public int EntityTypeUser { get; set; } = 10;
        public int EntityTypeServiceIssue { get; set; } = 22;
        public int GLAccoutTypeCreditCard { get; set; } = 15;
    }
}
