/*
 * Builds a constants object for one client and location by fetching code/value rows through the
 * injected data system and copying each known code onto a typed property. LoadConstants first
 * turns the returned table into a code-to-value dictionary, then reads each required code by name
 * and converts it with Convert, Double.TryParse or the VBStyleBool helper. The only shared state
 * is the data system, set once in the constructor and used once per call. A failed fetch gives
 * back an object with none of the mapped values set, while a table that does come back must hold
 * every code read by name.
 */
using Alvinex.Core.Settings;

namespace Alvinex.Core.Models.Settings;

/// <summary>
/// Service to load the Constants from the database based on RMID and RMLocID
/// </summary>
public class IxbeTixConstantsService :
    IIxbeTixConstantsService
{
    /// <summary>
    /// Data access dependency; LoadConstants calls it exactly once per call to fetch the constant
    /// rows.
    /// </summary>
    private readonly IPFDataSystem _pfDataSystem;

    /// <summary>
    /// Initializes a new instance of the <see cref="IxbeTixConstantsService"/> class.
    /// </summary>
    /// <param name="pfDataSystem">An implementation of <see cref="IPFDataSystem"/> used for database operations.</param>
    public IxbeTixConstantsService(IPFDataSystem pfDataSystem)
    {
        // The argument is stored as given; no null check is done here, so a null argument would
        // only fail later when LoadConstants calls it.
        _pfDataSystem = pfDataSystem;
    }

    /// <summary>
    /// Loads constants from the database for a specified client and location.
    /// </summary>
    /// <param name="ConnectionString">Connection String to appId Database</param>
    /// <param name="ClientID">The ID of the client whose constants are to be loaded.</param>
    /// <param name="LocationID">The ID of the location whose constants are to be used.</param>
    /// <returns>An <see cref="IIxbeTixConstants"/> that contains the loaded constants.</returns>
    public IIxbeTixConstants LoadConstants(
        string ConnectionString,
        int ClientID, 
        int LocationID)
    {
        
        // Holds the fetch result; its ReturnCode and DataTable decide whether any property gets
        // mapped.
        Common.IPFDataResponse ds;
        // Created before the fetch so that a failed fetch still returns an object, with only the
        // defaults its own type gives it.
        var ret = new CoreIxbeTixConstants();

        // The method name implies that missing constant rows may be created for this client and
        // location, so the call is more than a plain read.
        ds = _pfDataSystem.GetOrCreateConstantValuesForClientAndLocation(
            ConnectionString,
            ClientID,
            LocationID
            );

        // Mapping only happens when the return code is exactly 0 and a table exists; any other
        // code skips to the return with an unpopulated object.
        if (ds.ReturnCode == 0 && ds.ReturnDataAsDataTable != null)
        {

            // Code-to-value lookup that every assignment below reads from; keys are compared
            // case-sensitively with the default string comparer.
            var vals = new Dictionary<string, string>();
            string? code = null;
            string? value;
            // Rows are read in table order, and each one adds exactly one entry to the dictionary.
            foreach (System.Data.DataRow dr in ds.ReturnDataAsDataTable!.Rows)
            {
                // A DBNull cell turns into an empty string rather than null, so it still passes
                // the null check below and is stored as "".
                code = dr["ConstantCode"].ToString();
                value = dr["ConstantValue"].ToString();
                if (code != null && value != null)
                {
                    // Dictionary.Add throws ArgumentException when a code appears twice, so two
                    // rows with the same ConstantCode make the whole load fail.
                    vals.Add(code, value);
                }
            }

            // Each indexer read below throws KeyNotFoundException when its code is absent, and
            // Convert.ToInt32 throws FormatException on "" or non-numeric text, so one bad row
            // stops the whole mapping.
            ret.AlvinexVendorID = Convert.ToInt32(vals["VENDEFFMC"]);
            ret.AccountTypeForBills = vals["BLACCTTYP"];
            ret.CCBillPayMethod = vals["CCBLPYMETH"];
            ret.CCBillDefaultBankOption = vals["CCBLDFBK"];
            // VBStyleBool never throws on odd text, so these flag lookups can only fail when the
            // key itself is missing.
            ret.IsCCPropertyTheManagementCompany = VBStyleBool(vals["CCPRISMGMT"]);
            ret.ChargeCCTransactionToServiceManagerGLAccounts = VBStyleBool(vals["CCGLISSMCT"]);
            ret.CCTransactionGLAccountID = Convert.ToInt32(vals["CCGLACCONT"]);
            ret.MaintSupervisionGLAccountID = Convert.ToInt32(vals["MAINTSUPGL"]);
            ret.AdministratorRoleID = Convert.ToInt32(vals["RLADMIN"]);
            ret.BookkeeperRoleID = Convert.ToInt32(vals["RLBKKEEP"]);
            ret.ServiceManagerRoleID = Convert.ToInt32(vals["RLSRVMGR"]);
            ret.ServiceTechRoleID = Convert.ToInt32(vals["RLSRVTCH"]);
            ret.PropertyCoordinatorRoleID = Convert.ToInt32(vals["RLPROPCOOR"]);
            ret.BusinessDevelopmentRoleID = Convert.ToInt32(vals["RLBUSDEV"]);
            // String-valued constants are copied unchanged; any list format inside them is left
            // for the consumers to parse.
            ret.UnassignedServiceIssueUserIDs = vals["USUNASSIGN"];
            ret.DefaultUnAssignedUserID = Convert.ToInt32(vals["USUNASSNDF"]);
            ret.RepairChargeTypeID = Convert.ToInt32(vals["CHGREPAIR"]);
            ret.RentChargeTypeID = Convert.ToInt32(vals["CTIDRC"]);
            ret.RentAssistanceChargeTypeID = Convert.ToInt32(vals["CTIDRCASST"]);
            ret.RentMTMChargeTypeID = Convert.ToInt32(vals["CTIDRCMTM"]);
            ret.ServiceIssueUDFIDReviewed = Convert.ToInt32(vals["UDFSIRVD"]);
            ret.ServiceIssueUDFIDType = Convert.ToInt32(vals["UDFSITYPE"]);
            ret.UserUDFIDVendorID = Convert.ToInt32(vals["UDFUSVNDID"]);
            ret.UserUDFIDBillRate = Convert.ToInt32(vals["UDFUSBLRTE"]);
            ret.PropertyUDFIDPropertyManagementCompanyMaintenanceRate = Convert.ToInt32(vals["UDFPROPAMR"]);
            ret.PropertyUDFIDMaintenanceZone = Convert.ToInt32(vals["UDFPROPMZ"]);
            ret.TenantUDFIDMTMRenewalDate = Convert.ToInt32(vals["UDFTNMTMRN"]);
            ret.TenantUDFIDDelinquencyStatus = Convert.ToInt32(vals["UDFTNDELST"]);
            ret.TenantUDFIDPaymentAgreementDate = Convert.ToInt32(vals["UDFTNPADTE"]);
            ret.TenantUDFIDPaymentAgreementAmount = Convert.ToInt32(vals["UDFTNPAAMT"]);
            ret.SystemUDFIDFiveDayDate = Convert.ToInt32(vals["UDFSYSFVDT"]);
            ret.TurnoverCategoryID = Convert.ToInt32(vals["CATIDTURN"]);
            ret.MaintSupervisionCategoryID = Convert.ToInt32(vals["CATIDMNSUP"]);
            ret.ClosedStatusIDs = vals["STIDCLOSED"];
            ret.DefaultClosedStatusID = Convert.ToInt32(vals["STIDDEFCLS"]);
            ret.DefaultServiceIssueStatusID = Convert.ToInt32(vals["SISTATUSDF"]);
            ret.DefaultServiceIssuePriorityID = Convert.ToInt32(vals["SIPRIORTDF"]);
            ret.DefaultServiceIssueHistoryCategoryID = Convert.ToInt32(vals["SIHISTCATR"]);
            ret.RepairInventoryItemID = Convert.ToInt32(vals["INVITRPR"]);
            ret.ClosedWorkOrdersPerDayGoal = Convert.ToInt32(vals["CLWODYGOAL"]);
            ret.FiveDayTextMessageTemplateID = Convert.ToInt32(vals["5DYTXTTMP"]);
            // Convert.ToDecimal parses with the current culture, so a value such as "1,5" can be
            // read differently depending on the machine's regional settings.
            ret.FiveDayThresholdAmount = Convert.ToDecimal(vals["5DYTHRAMT"]);
            ret.FiveDayEmailLetterTemplateID = Convert.ToInt32(vals["5DYEMLTTMP"]);
            ret.FiveDayNoticeLetterTemplateID = Convert.ToInt32(vals["5DYNOTTMP"]);
            ret.FiveDayChargeAmountTenant = Convert.ToDecimal(vals["5DYCHGAMT"]);
            ret.FiveDayChargeAmountOwner = Convert.ToDecimal(vals["5DYCHGAMO"]);
            ret.FiveDayChargeTypeIDTenant = Convert.ToInt32(vals["5DYCHGTYP"]);
            ret.FiveDayInventoryItemID = Convert.ToInt32(vals["5DYINVITEM"]);
            ret.FiveDayHistoryCategoryID = Convert.ToInt32(vals["5DYHSTCAT"]);
            ret.FiveDayGLAccountID = Convert.ToInt32(vals["5DYGLACCT"]);
            ret.FiveDayServiceIssueCategoryID = Convert.ToInt32(vals["5DYSICAT"]);
            ret.FiveDayServiceIssueStatusID = Convert.ToInt32(vals["5DYSISTAT"]);
            ret.FiveDayServiceIssuePriorityID = Convert.ToInt32(vals["5DYSIPRIOR"]);
            ret.FiveDayServiceIssueDueDateDays = Convert.ToInt32(vals["5DYSIDDDAY"]);
            ret.FiveDayServiceIssueType = vals["5DYSITYPE"];
            ret.FiveDayAllowUserToChooseLetter = VBStyleBool(vals["5DYCHOSLTR"]);
            ret.RenewalMonthsNotice = Convert.ToInt32(vals["RNWMTHNTC"]);
            ret.RenewalMonthsWarning = Convert.ToInt32(vals["RNWMTHWARN"]);
            ret.LeaseTermIDMTM = Convert.ToInt32(vals["LSTRMIDMTM"]);
            ret.LetterIDLeaseRenewalForm = Convert.ToInt32(vals["LTRIDLSERN"]);
            ret.LetterIDMTMConversionForm = Convert.ToInt32(vals["LTRIDMTMCN"]);
            ret.LetterIDServiceIssueInformation = Convert.ToInt32(vals["LTRIDSIINF"]);
            ret.LetterIDsSelectForCollections = vals["LTRIDSELCL"];
            ret.LetterIDsSelectForRenewals = vals["LTRIDSELRN"];
            ret.LetterIDTurnoverContribution = Convert.ToInt32(vals["LTRIDUNTTO"]);
            ret.LetterIDFundingRequest = Convert.ToInt32(vals["LTRIDOWNFD"]);
            ret.LetterIDServiceIssueFundingRequest = Convert.ToInt32(vals["LTRIDSIFND"]);
            ret.AskTurnoverContribution = vals["ASKUNTOAMT"];
            ret.AskFundingRequest = vals["ASKOWNFUND"];
            ret.AskServiceIssueContribution = vals["ASKSIAMUNT"];
            ret.DefaultCollectionsTextMessage = vals["TXMCOLLECT"];
            ret.DefaultRenewalsTextMessage = vals["TXMRENEWAL"];
            ret.EmailAddressForCollections = vals["EMLCOLLECT"];
            ret.EmailAddressForRenewals = vals["EMLRENEWAL"];
            ret.EmailAddressForMaintenance = vals["EMLMAINT"];
            ret.EmailAddressForPFSupport = vals["EMLPFSPPRT"];
            ret.EmailAddressForOwners = vals["EMLOWNERS"];
            ret.MaintenanceMakeReadyActionIDs = vals["MRMNTACTID"];
            ret.ServiceIssueMarkupOwner = Convert.ToInt32(vals["SIMRKUPOWN"]);
            ret.ServiceIssueMarkupTenant = Convert.ToInt32(vals["SIMRKUPTNT"]);
            ret.DefaultBillMarkup = Convert.ToDecimal(vals["BLMARKUP"]);
            ret.BillMarkupAsPercentage = VBStyleBool(vals["BLMKUPPERC"]);
            ret.C2MRestURL = vals["C2MRESTURL"];
            ret.C2MBatchURL = vals["C2MBTCHURL"];
            ret.C2MUserID = vals["C2MUSERID"];
            ret.C2MPassword = vals["C2MPWD"];
            ret.C2MDefaultPaymentType = Convert.ToInt32(vals["C2MDFPMTTP"]);
            ret.MailingChargeTypeIDTenant = Convert.ToInt32(vals["MAILCHGTYP"]);
            ret.MailingGLAccountIDToBillPropertyManagementCompany = Convert.ToInt32(vals["MAILGLPRMG"]);
            ret.MailingHistoryCategoryID = Convert.ToInt32(vals["MAILHSTCAT"]);
            ret.MailingHistoryCategoryEnabled = VBStyleBool(vals["MAILHSTCTE"]);
            ret.MailFuzeSubscriptionFeeGLAccountID = Convert.ToInt32(vals["MLFZESUBGL"]);
            ret.PaymentFeeGLAccountID = Convert.ToInt32(vals["EFFPMTFEGL"]);
            ret.DefaultOwnerHistoryCategoryID = Convert.ToInt32(vals["OWNRHSTCAT"]);
            ret.AlvinexRentManagerRestURL = vals["EFFRESTURL"];
            ret.AlvinexRentManagerLocationID = Convert.ToInt32(vals["EFFLOC"]);
            ret.AlvinexRentManagerUserID = vals["EFFRMUID"];
            ret.AlvinexRentManagerPassword = vals["EFFRMPWD"];
            ret.AlvinexMailChargeTypeID = Convert.ToInt32(vals["EFFMLCHTYP"]);
            ret.AlvinexRentManagerPropertyID = Convert.ToInt32(vals["EFFMLPROP"]);
            ret.MailFuzeSetupFeeChargeTypeID = Convert.ToInt32(vals["MFSTPCHTYP"]);
            ret.MailFuzeMonthlyFeeChargeTypeID = Convert.ToInt32(vals["MFMNTCHTYP"]);

            ret.RentManagerPartnerToken = vals["RMPTRTOKEN"];
            ret.MailFuzeCreateBillSubscriptionFee = VBStyleBool(vals["MLFZCBSUBR"]);
            ret.MailFuzeSubscriptionFeePropertyMethod = Convert.ToInt32(vals["MFCBSBPRBL"]);
            ret.MailFuzeSubscriptionFeeThisPropertyID = Convert.ToInt32(vals["MFPROPBLSB"]);
            ret.MailFuzeCreateBillMailingFee = VBStyleBool(vals["MLFZCBMAIL"]);
            ret.MailFuzeGroupByPropertyCostCode = VBStyleBool(vals["MLFZGBPCC"]);
            ret.MailFuzeMailingFeePropertyMethod = Convert.ToInt32(vals["MFCBMLPRBL"]);
            ret.MailFuzeMailingFeeThisPropertyID = Convert.ToInt32(vals["MFPROPBLML"]);
            ret.MailFuzeChargeBackOwners = VBStyleBool(vals["MLFZOWNBLG"]);
            ret.MailFuzeChargeBackOwnersMethod = Convert.ToInt32(vals["MLFZOWNCBM"]);
            ret.MailFuzeChargeBackOwnersMarkup = VBStyleBool(vals["MLFZOWNMU"]);
            ret.MailFuzeChargeBackOwnersMarkupMethod = Convert.ToInt32(vals["MLFZOWNMUM"]);
            // The markup amount uses TryParse instead of Convert, so unparseable text leaves the
            // property at its prior value instead of throwing; the key must still exist.
            double markupAmount;
            if (Double.TryParse(vals["MLFZOWNMA"], out markupAmount))
            {
                // Set only on a successful parse; for example "2.5" gives 2.5, while "abc" leaves
                // the default in place.
                ret.MailFuzeChargeBackOwnersMarkupAmount = markupAmount;
            }
            ret.MailFuzeChargeBackOwnersMarkupAmountEnabled = VBStyleBool(vals["MLFZOWNMAE"]);
            double markupPercent;
            // Same lenient pattern as the amount: a failed parse keeps the existing percent, and a
            // missing key still throws from the indexer.
            if (Double.TryParse(vals["MLFZOWNMP"], out markupPercent)) {
                ret.MailFuzeChargeBackOwnersMarkupPercent = markupPercent;
            }
            ret.MailFuzeChargeBackOwnersMarkupPercentEnabled = VBStyleBool(vals["MLFZOWNMPE"]);
            ret.MailFuzeCreateOwnerInvoice = VBStyleBool(vals["MFOBCRINVC"]);
            ret.MailFuzeOwnerInvoiceChargeTypeID = Convert.ToInt32(vals["MFOBINVCTP"]);
            ret.MailFuzeCreateOwnerBill = VBStyleBool(vals["MFOBCRBILL"]);
            ret.MailFuzeOwnerBillVendorMethod = Convert.ToInt32(vals["MFCBSBVNBL"]);
            ret.MailFuzeOwnerBillThisVendorID = Convert.ToInt32(vals["MFVENDBLOW"]);
            ret.MailFuzeChargeTenants = VBStyleBool(vals["MLFZCHGTNT"]);
            ret.MailFuzeReturnAddressMethod = Convert.ToInt32(vals["MFRAOPTION"]);
            ret.MailFuzeReturnAddressThisProperty = Convert.ToInt32(vals["MFRATPPROP"]);
            ret.MailFuzeReturnAddressThisPropertyAddressType = Convert.ToInt32(vals["MFRATPADTY"]);
            ret.MailFuzeReturnAddressRecipientAddressType = Convert.ToInt32(vals["MFRARCADTY"]);
            ret.MailFuzeReturnAddressManageAmericaMethod = Convert.ToInt32(vals["MFRAMAOPTION"]);
            ret.MailFuzeReturnAddressManageAmericaThisProperty = Convert.ToInt32(vals["MFRAMATPPROP"]);
            ret.MailFuzeReturnAddressManageAmericaThisPropertyAddressType = Convert.ToInt32(vals["MFRAMATPADTY"]);
            ret.MailFuzeReturnAddressManageAmericaRecipientAddressType = Convert.ToInt32(vals["MFRAMARCADTY"]);

            ret.MailingGLAccountID = Convert.ToInt32(vals["MAILGLACCT"]);

            ret.MaulFuzeCostCodesEnabled = VBStyleBool(vals["MLFZCCE"]);
            // The five batch-size controls are read as separate integers; no ordering between them
            // is checked here.
            ret.MailFuzeBatchSizeControlXL = Convert.ToInt32(vals["MLFZBC_XL"]);
            ret.MailFuzeBatchSizeControlLG = Convert.ToInt32(vals["MLFZBC_LG"]);
            ret.MailFuzeBatchSizeControlMD = Convert.ToInt32(vals["MLFZBC_MD"]);
            ret.MailFuzeBatchSizeControlSM = Convert.ToInt32(vals["MLFZBC_SM"]);
            ret.MailFuzeBatchSizeControlXS = Convert.ToInt32(vals["MLFZBC_XS"]);
            ret.BlankPagePaddingForOddNumberedDocumentEnabled = VBStyleBool(vals["BPPFONDE"]);
            ret.BlankPageWatermarkEnabled = VBStyleBool(vals["BPPWME"]);
            ret.BlankPageShowInPreviewEnabled = VBStyleBool(vals["BPPSIPE"]);
            ret.MailFuzeFixDocumentDimensions = VBStyleBool(vals["MLFZFDD"]);
            // Hard-coded rather than read from the table, and assigned only on the success path,
            // so a failed fetch leaves this at its type default.
            ret.PopDocConfidenceThreshold = .95;
        }

        // Returned in both cases; callers cannot tell a failed fetch from a successful one by the
        // return value alone.
        return ret;
    }


    /// <summary>
    /// Converts an object to a boolean value using a VB.Net-style logic based on its string representation or other simple conversion rules.
    /// </summary>
    /// <param name="input">The object to be converted. It can be of any type, but preferably a string or a type that can be directly converted into a string.</param>
    /// <returns>Returns <c>true</c> for non-zero numbers or a case-insensitive "true" string; otherwise, returns <c>false</c>.</returns>
    public static bool VBStyleBool(object? input)
    {
        // VB.net style logic to convert to boolean
        if (input == null)
        {
            // A null input counts as false before any parsing is tried.
            return false;
        }
        // Whitespace is trimmed, and a ToString that returns null becomes "", which later falls
        // through to false.
        string value = input.ToString()?.Trim() ?? "";
        int n;
        // Integers are tried first: "1" or " -2 " give true and "0" gives false; text out of Int32
        // range, such as "2147483648", fails here and goes on to the Boolean check.
        if (Int32.TryParse(value, out n))
        {
            return (n != 0);
        }
        bool b;
        // Boolean.TryParse ignores case, so "TRUE" gives true and "False" gives false.
        if (Boolean.TryParse(value, out b))
        {
            return b;
        }
        // Any other text, for example "yes", "Y" or "", gives false without an error.
        return false;
    }
}
