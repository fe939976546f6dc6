' Wraps a remote REST API for tenant data: it runs two grid reports, counts contacts, reads
' balances, posts one-off and recurring charges or credits, and lists residents, phone numbers and
' email addresses. Each method builds a relative URI, and for writes a JSON body. It sends the
' request through a fresh RentManagerAPIHelper with the caller's base URL and token, then hands
' the raw result to PFDataResponse.ProcessRMAPIError. JSON is parsed only when ReturnCode is 0 and
' the returned text is non-empty. The methods share no state; each one creates its own helper,
' response and table, so they can be called in any order.
Imports System.Net 'Needed for decoding text
Imports System.Net.Http
Imports System.IO 'Used when writing to file
Imports System.Math
Imports System.Web 'Added this so we can use HTMLEncode() and HTMLDecode() in here.
Imports System.Text.Json
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Tenants

    Private _TenantID As Integer
    Public Property TenantID As Integer
        Get
            Return _TenantID
        End Get
        Set(ByVal Value As Integer)
            _TenantID = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1 and has only a getter here, so nothing in this file changes the value it
    ''' reports.
    ''' </summary>
    Private _ParentTypeTenant As Integer = 1
    Public ReadOnly Property ParentTypeTenant As Integer
        Get
            Return _ParentTypeTenant
        End Get
    End Property

    ''' <summary>
    ''' Created with the object, so UserDefinedValues is an empty list rather than Nothing until a
    ''' caller replaces the reference through the setter.
    ''' </summary>
    Private _UserDefinedValues As New List(Of UserDefinedFields)
    Public Property UserDefinedValues As List(Of UserDefinedFields)
        Get
            Return _UserDefinedValues
        End Get
        Set(ByVal Value As List(Of UserDefinedFields))
            _UserDefinedValues = Value
        End Set
    End Property

    Private _TenantDisplayID As Integer
    Public Property TenantDisplayID As Integer
        Get
            Return _TenantDisplayID
        End Get
        Set(ByVal Value As Integer)
            _TenantDisplayID = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs report 85 in summary mode with the JSON stream option and copies five fields from each
    ''' row of the Grid1 array into a new DataTable. A row lacking an AccountsAccountID property is
    ''' dropped, so the table can be shorter than the grid. On any failure the table is never
    ''' attached, and the response carries only what ProcessRMAPIError set.
    ''' </summary>
    Public Function GetDelinquencyReport(ByVal RestURL As String, ByVal APIToken As String) As PFDataResponse

        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse

        Dim dResponse As New PFDataResponse

        'This report returns a grid, and each record of the grid shows a tenant, unit, tenant's move in date and the outstanding balance.
        ApiURI = "/Reports/85/RunReport?GetOptions=ReturnJSONStream&parameters=IsSummary,true"

        APIResponse = RMApiHelper.GetRentManagerData(RestURL, APIToken, ApiURI)
        ' ProcessRMAPIError sets ReturnCode, which is the only success test below. Parsing must
        ' come after this call.
        dResponse.ProcessRMAPIError(APIResponse, False)

        Dim tmpMoveInDate As DateTime
        Dim dt As New DataTable
        dt.Columns.Add("UnitID", Type.GetType("System.Int32"))
        dt.Columns.Add("UnitName", Type.GetType("System.String"))
        dt.Columns.Add("TenantID", Type.GetType("System.Int32"))
        dt.Columns.Add("TenantName", Type.GetType("System.String"))
        dt.Columns.Add("MoveInDate", Type.GetType("System.DateTime"))
        ' Both checks matter: a zero code with an empty body still skips parsing, and
        ' ReturnDataAsDataTable is then left unset.
        If dResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then 'success

            Dim jsonObject As JObject
            Dim jsonArray As JArray
            'tokenize the JSON object into the individual data rows
            jsonObject = JObject.Parse(APIResponse.ReturnData)

            ' The report body is an object whose Grid1 member holds the rows. It is turned back
            ' into text and parsed again as an array.
            jsonArray = JArray.Parse(jsonObject("Grid1").ToString)

            'We are going to read through what was returned and pull out the specific fields that we want from rentmanager and then throw away the rest
            For Each dr As JToken In jsonArray
                ' The indexer returns Nothing only when the property is absent. A property present
                ' with a JSON null value still passes this test.
                If Not (IsNothing(dr("AccountsAccountID"))) Then

                    Dim ndr As DataRow
                    ndr = dt.NewRow
                    'Need to convert the string to a DateTime
                    tmpMoveInDate = dr("LeasesMoveInDate")
                    ndr("UnitID") = dr("SubEntitiesSubEntityID")
                    ndr("UnitName") = dr("SubEntitiesName")
                    ndr("TenantID") = dr("AccountsAccountID")
                    ndr("TenantName") = dr("AccountsName")
                    ' Formatting as a short date drops the time part before the value goes into
                    ' the DateTime column.
                    ndr("MoveInDate") = tmpMoveInDate.ToShortDateString
                    dt.Rows.Add(ndr)

                End If
            Next dr

            dResponse.ReturnDataAsDataTable = dt
        End If

        Return dResponse

    End Function

    ''' <summary>
    ''' Runs report 70 for one property or, with PropID left at -1, for no property filter. It maps
    ''' Grid1 rows exactly as GetDelinquencyReport does, into the same five columns. Unlike that
    ''' report, this URI does not ask for the JSON stream option.
    ''' </summary>
    Public Function GetRentRollAnalysisReport(ByVal RestURL As String, ByVal APIToken As String, Optional ByVal PropID As Integer = -1, Optional ByVal AsOfDate As DateTime = Nothing) As PFDataResponse

        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse

        Dim dResponse As New PFDataResponse

        'This report returns a grid, and each record of the grid shows a tenant, unit, tenant's move in date and the outstanding balance.
        ApiURI = "/Reports/70/RunReport"
        'Append any parameters if needed
        If AsOfDate = Nothing Then
            ' An omitted Date argument equals DateTime.MinValue, which compares equal to Nothing.
            ' Such a call therefore runs as of today's date with a midnight time, and so does an
            ' explicit MinValue.
            AsOfDate = Today
        End If
        ' AsOfDate is always sent, PropertyIDs only when a property is given, in the same string.
        ' Example: PropID 12 gives "?parameters=PropertyIDs,12;AsOfDate," followed by the date in
        ' the current culture's short format; no property gives "?parameters=AsOfDate,...".
        ApiURI = ApiURI & "?parameters=" & If(PropID <> -1, "PropertyIDs," & PropID.ToString & ";", "") & "AsOfDate," & AsOfDate.ToShortDateString

        APIResponse = RMApiHelper.GetRentManagerData(RestURL, APIToken, ApiURI)
        dResponse.ProcessRMAPIError(APIResponse, False)

        Dim tmpMoveInDate As DateTime
        Dim dt As New DataTable
        dt.Columns.Add("UnitID", Type.GetType("System.Int32"))
        dt.Columns.Add("UnitName", Type.GetType("System.String"))
        dt.Columns.Add("TenantID", Type.GetType("System.Int32"))
        dt.Columns.Add("TenantName", Type.GetType("System.String"))
        dt.Columns.Add("MoveInDate", Type.GetType("System.DateTime"))
        If dResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then 'success

            Dim jsonObject As JObject
            Dim jsonArray As JArray
            'tokenize the JSON object into the individual data rows
            jsonObject = JObject.Parse(APIResponse.ReturnData)

            ' The parsing is the same as the delinquency report, so any change to the column set
            ' or to the skip rule should be made in both places.
            jsonArray = JArray.Parse(jsonObject("Grid1").ToString)

            'We are going to read through what was returned and pull out the specific fields that we want from rentmanager and then throw away the rest
            For Each dr As JToken In jsonArray
                If Not (IsNothing(dr("AccountsAccountID"))) Then

                    Dim ndr As DataRow
                    ndr = dt.NewRow
                    'Need to convert the string to a DateTime
                    tmpMoveInDate = dr("LeasesMoveInDate")
                    ndr("UnitID") = dr("SubEntitiesSubEntityID")
                    ndr("UnitName") = dr("SubEntitiesName")
                    ndr("TenantID") = dr("AccountsAccountID")
                    ndr("TenantName") = dr("AccountsName")
                    ndr("MoveInDate") = tmpMoveInDate.ToShortDateString
                    dt.Rows.Add(ndr)

                End If
            Next dr

            dResponse.ReturnDataAsDataTable = dt
        End If

        Return dResponse

    End Function

    ''' <summary>
    ''' Counts the contacts whose ParentID equals TenantID by parsing the response as an array and
    ''' storing its length. An empty array gives 0. On failure ReturnDataAsInteger is not set here.
    ''' </summary>
    Public Function GetContactCountForTenant(ByVal RestURL As String, ByVal APIToken As String, ByVal TenantID As Integer) As PFDataResponse
        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse

        Dim dResponse As New PFDataResponse

        'We are going to query the contacts object and put a filter on the call to limit It to the one new account and only return the AccountID field
        ApiURI = "/Contacts?filters=ParentID,eq," & TenantID.ToString

        APIResponse = RMApiHelper.GetRentManagerData(RestURL, APIToken, ApiURI)
        dResponse.ProcessRMAPIError(APIResponse, False)

        If dResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then 'success

            Dim jArray As JArray
            jArray = JArray.Parse(APIResponse.ReturnData)
            dResponse.ReturnDataAsInteger = jArray.Count

        End If

        Return dResponse
    End Function

    ''' <summary>
    ''' Posts a single charge against one tenant and returns only the status from ProcessRMAPIError;
    ''' the response body is not read. Both record IDs are sent as -1, and the tenant ID appears in
    ''' the body as AccountID and again in the URI.
    ''' </summary>
    Public Function AddTenantCharge(ByVal RestURL As String, ByVal APIToken As String, ByVal TenantID As Integer, ByVal PropertyID As Integer, ByVal UnitID As Integer, ByVal ChargeTypeID As Integer, ByVal Amount As Decimal, ByVal Comment As String, ByVal ChargeDate As Date) As PFDataResponse

        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse

        Dim dResponse As New PFDataResponse

        'Create the tenant charge to add
        Dim nTenantCharge As New Charge
        nTenantCharge.ID = -1
        nTenantCharge.ChargeID = -1
        nTenantCharge.AccountID = TenantID
        nTenantCharge.PropertyID = PropertyID
        nTenantCharge.UnitID = UnitID
        nTenantCharge.ChargeTypeID = ChargeTypeID
        nTenantCharge.Amount = Amount
        nTenantCharge.Comment = Comment
        nTenantCharge.TransactionDate = ChargeDate
        ' With Unspecified handling, Newtonsoft writes TransactionDate without converting it to or
        ' from UTC, so no Z or offset suffix is added. The recurring-charge methods below use
        ' default settings instead.
        Dim jsonSettings As New Newtonsoft.Json.JsonSerializerSettings With {
            .DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Unspecified
        }
        Dim JSONData As String
        JSONData = Newtonsoft.Json.JsonConvert.SerializeObject(nTenantCharge, jsonSettings)
        ApiURI = "/Tenants/" & TenantID.ToString & "/Charges"

        APIResponse = RMApiHelper.PostRentManagerData(RestURL, APIToken, ApiURI, JSONData, Nothing)
        dResponse.ProcessRMAPIError(APIResponse, False)

        Return dResponse
    End Function

    ''' <summary>
    ''' Posts a monthly recurring charge for a tenant and unit. The two dates use different markers:
    ''' a FromDate equal to Nothing (MinValue) and a ToDate equal to Date.MaxValue are both left
    ''' unset on the object. The serialized body then carries whatever RecurringCharge holds by
    ''' default for that field.
    ''' </summary>
    Public Function AddTenantRecurringCharge(ByVal RestURL As String, ByVal APIToken As String, ByVal TenantID As Integer, ByVal UnitID As Integer, ByVal ChargeTypeID As Integer, ByVal Amount As Decimal, ByVal Comment As String, ByVal FromDate As Date, ByVal ToDate As Date) As PFDataResponse

        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse

        Dim dResponse As New PFDataResponse

        'Create the recurring transaction (Charge) object to add
        Dim nRecurringCharge As New RecurringCharge
        nRecurringCharge.RecurringChargeID = -1
        nRecurringCharge.EntityType = "Tenant"
        nRecurringCharge.EntityKeyID = TenantID
        nRecurringCharge.UnitID = UnitID
        nRecurringCharge.Frequency = 1 '1 time per month
        nRecurringCharge.ChargeTypeID = ChargeTypeID
        nRecurringCharge.Amount = Amount
        nRecurringCharge.Comment = Comment
        If FromDate <> Nothing Then nRecurringCharge.FromDate = FromDate
        ' For example, passing Date.MaxValue for ToDate keeps ToDate out of this assignment, while
        ' any real end date such as the last day of a lease is copied over.
        If ToDate <> Date.MaxValue Then nRecurringCharge.ToDate = ToDate

        Dim JSONData As String
        JSONData = JsonConvert.SerializeObject(nRecurringCharge)
        ApiURI = "/Tenants/" & TenantID.ToString & "/RecurringCharges"

        APIResponse = RMApiHelper.PostRentManagerData(RestURL, APIToken, ApiURI, JSONData, Nothing)
        dResponse.ProcessRMAPIError(APIResponse, False)

        Return dResponse
    End Function


    ''' <summary>
    ''' Posts a recurring credit through the same endpoint as AddTenantRecurringCharge, with the
    ''' caller's allocation list attached. The URI adds an embeds option naming CreditAllocations.
    ''' The date markers follow the same rules as the charge method.
    ''' </summary>
    Public Function AddTenantRecurringCredit(ByVal RestURL As String, ByVal APIToken As String, ByVal TenantID As Integer, ByVal UnitID As Integer, ByVal ChargeTypeID As Integer, ByVal Amount As Decimal, ByVal Comment As String, ByVal FromDate As Date, ByVal ToDate As Date, ByVal CreditAllocations As List(Of RecurringCharge.CreditAllocation)) As PFDataResponse

        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse

        Dim dResponse As New PFDataResponse

        'Create the recurring transaction (Charge) object to add
        Dim nRecurringCharge As New RecurringCharge
        nRecurringCharge.RecurringChargeID = -1
        nRecurringCharge.EntityType = "Tenant"
        nRecurringCharge.EntityKeyID = TenantID
        nRecurringCharge.UnitID = UnitID
        nRecurringCharge.Frequency = 1 '1 time per month
        nRecurringCharge.ChargeTypeID = ChargeTypeID
        ' Callers pass a positive amount and it is negated here. For example, 50.00 is sent as
        ' -50.00, and a negative input would go out as positive.
        nRecurringCharge.Amount = Decimal.Negate(Amount)
        nRecurringCharge.Comment = Comment
        nRecurringCharge.CreditAllocations = CreditAllocations
        If FromDate <> Nothing Then nRecurringCharge.FromDate = FromDate
        If ToDate <> Date.MaxValue Then nRecurringCharge.ToDate = ToDate

        Dim JSONData As String
        JSONData = JsonConvert.SerializeObject(nRecurringCharge)
        ApiURI = "/Tenants/" & TenantID.ToString & "/RecurringCharges?embeds=CreditAllocations"

        APIResponse = RMApiHelper.PostRentManagerData(RestURL, APIToken, ApiURI, JSONData, Nothing)
        dResponse.ProcessRMAPIError(APIResponse, False)

        Return dResponse
    End Function

    ''' <summary>
    ''' Builds the same body as AddTenantRecurringCharge but carries the caller's RecurringChargeID
    ''' instead of -1. It is posted to the same collection URI, so the ID in the body is the only
    ''' difference between the two requests.
    ''' </summary>
    Public Function EditTenantRecurringCharge(ByVal RestURL As String, ByVal APIToken As String, ByVal RecurringChargeID As Integer, ByVal TenantID As Integer, ByVal UnitID As Integer, ByVal ChargeTypeID As Integer, ByVal Amount As Decimal, ByVal Comment As String, ByVal FromDate As Date, ByVal ToDate As Date) As PFDataResponse

        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse

        Dim dResponse As New PFDataResponse

        'Create the recurring transaction (Charge) object to add
        Dim nRecurringCharge As New RecurringCharge
        nRecurringCharge.RecurringChargeID = RecurringChargeID
        nRecurringCharge.EntityType = "Tenant"
        nRecurringCharge.EntityKeyID = TenantID
        nRecurringCharge.UnitID = UnitID
        nRecurringCharge.Frequency = 1 '1 time per month
        nRecurringCharge.ChargeTypeID = ChargeTypeID
        nRecurringCharge.Amount = Amount
        nRecurringCharge.Comment = Comment
        If FromDate <> Nothing Then nRecurringCharge.FromDate = FromDate
        If ToDate <> Date.MaxValue Then nRecurringCharge.ToDate = ToDate

        Dim JSONData As String
        JSONData = JsonConvert.SerializeObject(nRecurringCharge)
        ApiURI = "/Tenants/" & TenantID.ToString & "/RecurringCharges"

        APIResponse = RMApiHelper.PostRentManagerData(RestURL, APIToken, ApiURI, JSONData, Nothing)
        dResponse.ProcessRMAPIError(APIResponse, False)


        Return dResponse
    End Function

    ''' <summary>
    ''' Lists tenants that have a contact whose last name contains the given text, using the ct
    ''' filter operator. Only TenantID and Name are copied, although the URI also embeds leases,
    ''' units and property. The two-column table is attached whether or not the call succeeds; on
    ''' failure it is simply empty.
    ''' </summary>
    Public Function GetResidentsForContactLastName(ByVal RestURL As String, ByVal APIToken As String, ByVal ContactLastName As String) As PFDataResponse

        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse
        Dim dResponse As New PFDataResponse
        Dim dt As New DataTable

        ' The search text is concatenated into the query string as given.
        ApiURI = "/Tenants?embeds=Leases.Unit,Property&filters=Contacts.LastName,ct," & ContactLastName
        APIResponse = RMApiHelper.GetRentManagerData(RestURL, APIToken, ApiURI)
        dResponse.ProcessRMAPIError(APIResponse, False)

        dt.Columns.Add("TenantID", Type.GetType("System.Int32"))
        dt.Columns.Add("TenantName", Type.GetType("System.String"))
        If dResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then 'success
            Dim jArray As JArray
            jArray = JArray.Parse(APIResponse.ReturnData)

            'iterate through each of the returned residents and load the ID and Name into the data table
            For Each [property] As JToken In jArray
                Dim dr As DataRow
                dr = dt.NewRow
                dr("TenantID") = [property]("TenantID")
                dr("TenantName") = [property]("Name")
                dt.Rows.Add(dr)
            Next
        End If

        dResponse.ReturnDataAsDataTable = dt
        Return dResponse

    End Function


    ''' <summary>
    ''' Reads a tenant balance returned as a bare number. For example, a body of 125.50 gives
    ''' 125.50D, while a non-numeric body gives 0.00D. Both IsNumeric and Convert.ToDecimal follow
    ''' the current culture's number format.
    ''' </summary>
    Public Function GetTenantBalance(ByVal RestURL As String, ByVal APIToken As String, ByVal TenantID As Integer) As PFDataResponse

        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse
        Dim dResponse As New PFDataResponse

        ApiURI = "/Tenants/" & TenantID.ToString & "/Balance"

        APIResponse = RMApiHelper.GetRentManagerData(RestURL, APIToken, ApiURI)
        dResponse.ProcessRMAPIError(APIResponse, False)

        If dResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then 'success
            If IsNumeric(APIResponse.ReturnData) Then
                dResponse.ReturnDataAsDecimal = Convert.ToDecimal(APIResponse.ReturnData)
            Else
                dResponse.ReturnDataAsDecimal = 0.00D
            End If
        End If

        Return dResponse

    End Function


    ''' <summary>
    ''' Returns one row per phone number, not per contact, joining contact fields and the embedded
    ''' tenant's ID and name onto each number. The result is a bare DataTable, so error details from
    ''' dResponse never reach the caller, who sees an empty table instead.
    ''' </summary>
    Public Function GetPhoneNumbersForTenant(ByVal RestURL As String, ByVal APIToken As String, ByVal TenantID As Integer, Optional ByVal PrimaryContactOnly As Boolean = False, Optional ByVal PrimaryPhoneNumberOnly As Boolean = False, Optional ByVal TextableNumbersOnly As Boolean = False) As DataTable

        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse
        Dim dResponse As New PFDataResponse
        Dim dt As New DataTable

        'This API call can return multiple phone numbers for each contact. 
        ApiURI = "/Tenants/" & TenantID.ToString & "/Contacts?embeds=PhoneNumbers,Tenant" _
                & "&fields=Tenant.TenantID,Tenant.Name,ContactID,FirstName,LastName,IsPrimary,PhoneNumbers.PhoneNumberID,PhoneNumbers.PhoneNumber,PhoneNumbers.StrippedPhoneNumber,PhoneNumbers.IsPrimary,PhoneNumbers.IsTextReady"
        ' The primary-contact filter is applied by the server. The two phone-number flags are
        ' applied while looping below.
        If PrimaryContactOnly = True Then ApiURI = ApiURI & "&filters=IsPrimary,eq,true"
        APIResponse = RMApiHelper.GetRentManagerData(RestURL, APIToken, ApiURI)
        dResponse.ProcessRMAPIError(APIResponse, False)

        dt.Columns.Add("AccountID", Type.GetType("System.Int32"))
        dt.Columns.Add("TenantName", Type.GetType("System.String"))
        dt.Columns.Add("ContactID", Type.GetType("System.Int32"))
        dt.Columns.Add("ContactFirstName", Type.GetType("System.String"))
        dt.Columns.Add("ContactLastName", Type.GetType("System.String"))
        dt.Columns.Add("ContactIsPrimary", Type.GetType("System.Boolean"))
        dt.Columns.Add("PhoneNumberID", Type.GetType("System.Int32"))
        dt.Columns.Add("PhoneNumber", Type.GetType("System.String"))
        dt.Columns.Add("StrippedPhoneNumber", Type.GetType("System.String"))
        dt.Columns.Add("PhoneNumberIsPrimary", Type.GetType("System.Boolean"))
        dt.Columns.Add("IsTextReady", Type.GetType("System.Boolean"))
        If dResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then 'success

            Dim jArray As JArray
            Dim jPhoneNumberArray As JArray
            Dim jTenant As JObject
            jArray = JArray.Parse(APIResponse.ReturnData)
            For Each contact As JObject In jArray
                ' A contact without a PhoneNumbers member yields Nothing and is skipped entirely,
                ' so it adds no row.
                jPhoneNumberArray = contact("PhoneNumbers")
                If Not IsNothing(jPhoneNumberArray) Then
                    jTenant = contact("Tenant")
                    For Each pn As JObject In jPhoneNumberArray
                        ' Convert.ToBoolean of a missing flag gives False, so with a filter on, a
                        ' number lacking the flag is excluded. With both filters on, only numbers
                        ' that are both primary and text-ready remain; for example, a contact with
                        ' three numbers, one of them primary and textable, contributes one row.
                        If PrimaryPhoneNumberOnly = True And Convert.ToBoolean(pn("IsPrimary")) = False Then Continue For
                        If TextableNumbersOnly = True And Convert.ToBoolean(pn("IsTextReady")) = False Then Continue For

                        Dim dr As DataRow
                        dr = dt.NewRow
                        dr("ContactID") = contact("ContactID")
                        dr("ContactFirstName") = contact("FirstName")
                        dr("ContactLastName") = contact("LastName")
                        dr("ContactIsPrimary") = contact("IsPrimary")
                        ' AccountID and TenantName come from the embedded Tenant object, not from
                        ' the contact.
                        dr("AccountID") = jTenant("TenantID")
                        dr("TenantName") = jTenant("Name")
                        dr("PhoneNumberID") = pn("PhoneNumberID")
                        dr("PhoneNumber") = pn("PhoneNumber")
                        dr("StrippedPhoneNumber") = pn("StrippedPhoneNumber")
                        dr("PhoneNumberIsPrimary") = pn("IsPrimary")
                        dr("IsTextReady") = pn("IsTextReady")
                        dt.Rows.Add(dr)
                    Next pn
                End If
            Next contact

        End If

        Return dt
    End Function

    ''' <summary>
    ''' Lists the tenant's contacts whose Email contains an @ sign, optionally only the primary one.
    ''' The extra condition goes inside the same filters value after a semicolon. For tenant 7 with
    ''' PrimaryContactOnly set, the filter part becomes Email,ct,@;IsPrimary,eq,true. Like the phone
    ''' lookup, it returns a bare table that is empty when the call fails.
    ''' </summary>
    Public Function GetEmailAddressesForTenant(ByVal RestURL As String, ByVal APIToken As String, ByVal TenantID As Integer, Optional ByVal PrimaryContactOnly As Boolean = False) As DataTable

        Dim RMApiHelper As New RentManagerAPIHelper
        Dim ApiURI As String
        Dim APIResponse As RMAPIResponse
        Dim dResponse As New PFDataResponse
        Dim dt As New DataTable

        ApiURI = "/Tenants/" & TenantID.ToString & "/Contacts?filters=Email,ct,@" _
                & If(PrimaryContactOnly = True, ";IsPrimary,eq,true", String.Empty) _
                & "&fields=ContactID,Email,FirstName,IsPrimary,LastName,ParentID"
        APIResponse = RMApiHelper.GetRentManagerData(RestURL, APIToken, ApiURI)
        dResponse.ProcessRMAPIError(APIResponse, False)

        dt.Columns.Add("ContactID", Type.GetType("System.Int32"))
        dt.Columns.Add("Email", Type.GetType("System.String"))
        dt.Columns.Add("FirstName", Type.GetType("System.String"))
        dt.Columns.Add("LastName", Type.GetType("System.String"))
        dt.Columns.Add("IsPrimary", Type.GetType("System.Boolean"))
        dt.Columns.Add("TenantID", Type.GetType("System.Int32"))
        If dResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then 'success

            Dim jArray As JArray
            jArray = JArray.Parse(APIResponse.ReturnData)
            For Each contact As JObject In jArray

                Dim dr As DataRow
                dr = dt.NewRow
                dr("ContactID") = contact("ContactID")
                dr("Email") = contact("Email")
                dr("LastName") = contact("LastName")
                dr("FirstName") = contact("FirstName")
                dr("IsPrimary") = contact("IsPrimary")
                ' The contact's ParentID is stored as TenantID, since the request is scoped under
                ' that tenant's contacts.
                dr("TenantID") = contact("ParentID")
                dt.Rows.Add(dr)
            Next contact

        End If

        Return dt
    End Function

End Class
