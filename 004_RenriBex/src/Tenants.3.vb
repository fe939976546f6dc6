' Wraps tenant calls to a remote REST API. Each method builds a relative resource path with query
' options and passes it, with the base URL and token, to a helper object that performs a GET, POST
' or DELETE. The raw reply then goes through PFDataResponse.ProcessRMAPIError to get a return
' code. Read methods declare the DataTable columns before the call and fill rows from the parsed
' JSON only when the code is zero and a body came back, so a failed call still yields an empty
' table with the full schema. Write methods serialize an object with Newtonsoft and return only
' the processed status. Each method creates its own helper and response objects, so no call
' depends on another having run first.
Imports System.Net.Cache
Imports Alvinex.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports UtilitiesSharedAbstractions

Partial Public Class Tenants

#Region "Tenant Listing"

    ''' <summary>
    ''' Hands the whole listing to a TenantListing built from the connection, property list, balance
    ''' threshold and address type, then asks it for recipients as of the given date with the
    ''' balance filter, UDF columns and tenant statuses applied; the tuple pairs the listing table
    ''' with a dictionary of UserDefinedFields keyed by string.
    ''' </summary>
    Public Function GetTenantsForPropertiesAndBalance(RestURL As String, APIToken As String, BalanceThreshold As Decimal, AsOfDate As Date, PropertyIDs As List(Of Properties), BalanceFilter As BalanceFilterType, AddressTypeID As Integer, IncludeUDFs As IList(Of UdfListingHelper.UdfColMapKey), IncludeTenantStatuses As IList(Of TenantStatus)) As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))

        ' The listing object is created per call and dropped afterwards, so nothing it gathers
        ' carries over between calls.
        Dim rm As New TenantListing(RestURL, APIToken, PropertyIDs, BalanceThreshold, AddressTypeID)

        Return rm.GetRecipientsForPropertiesAndBalance(AsOfDate, BalanceFilter, IncludeUDFs, IncludeTenantStatuses)

    End Function

#End Region

    ''' <summary>
    ''' Builds a new History note for one tenant, stamped with the current local time, and posts it
    ''' to that tenant's HistoryNotes collection; only the processed status comes back, not the
    ''' stored note.
    ''' </summary>
    Public Function AddTenantHistoryNote(RestURL As String, APIToken As String, TenantID As Integer, NoteText As String, HistoryCategoryID As Integer) As PFDataResponse
        Dim pdr As New PFDataResponse
        Dim History As New History
        Dim Attachment As New Attachment
        Dim rm As New RentManagerAPIHelper

        History.HistoryDate = Date.Now
        History.HistoryID = -1
        History.Note = NoteText
        ' ParentID is set to the same tenant ID used in the path, so the body and the URL name the
        ' same tenant.
        History.ParentID = TenantID
        History.HistoryCategoryID = HistoryCategoryID

        Dim JSONToSave As String
        Dim rmResp As RMAPIResponse

        Dim RestUtility As String = "/Tenants/" & TenantID.ToString & "/HistoryNotes"

        ' With Unspecified handling, Newtonsoft writes Date.Now without a zone designator, so the
        ' server receives the local clock time as is.
        Dim JsonSettings = New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified}
        JSONToSave = JsonConvert.SerializeObject(History, JsonSettings)

        rmResp = rm.PostRentManagerData(RestURL, APIToken, RestUtility, JSONToSave)

        ' ProcessRMAPIError reads the raw helper response into pdr; callers learn success or
        ' failure only from pdr's return code and message.
        pdr.ProcessRMAPIError(rmResp)

        Return pdr

    End Function
    ''' <summary>
    ''' Posts one value for one user-defined field of one tenant. The value travels as a string, so
    ''' the caller chooses its format; UpdateMTMRenewalDate, for example, passes a short date
    ''' string.
    ''' </summary>
    Public Function UpdateUserDefinedField(RestURL As String, APIToken As String, TenantID As Integer, UserDefinedFieldID As Integer, UserDefinedValue As String) As PFDataResponse
        Dim rm As New RentManagerAPIHelper
        Dim pdr As New PFDataResponse

        Dim rmResp As RMAPIResponse

        Dim RestUtility As String = "/Tenants/" & TenantID.ToString & "/UserDefinedValues"

        Dim U As New ServiceManager
        U.UserDefinedFieldID = UserDefinedFieldID
        U.ParentID = TenantID
        U.Value = UserDefinedValue

        Dim JSONToSave As String
        ' Unlike the history-note methods, this serializes with default settings, because the body
        ' carries no dates of its own.
        JSONToSave = JsonConvert.SerializeObject(U)

        rmResp = rm.PostRentManagerData(RestURL, APIToken, RestUtility, JSONToSave)

        pdr.ProcessRMAPIError(rmResp)

        Return pdr

    End Function
    ''' <summary>
    ''' Converts the date to text and reuses UpdateUserDefinedField, so the field ID, posting and
    ''' status handling are the same as for any other tenant field.
    ''' </summary>
    Public Function UpdateMTMRenewalDate(RestURL As String, APIToken As String, TenantID As Integer, TenantUDFIDMTMRenewalDate As Integer, MTMRenewalDate As Date) As PFDataResponse

        Dim rs As String

        Dim RMDAL As New PFDataSystem

        If IsDate(MTMRenewalDate) Then
            ' ToShortDateString follows the current thread culture, so the stored text depends on
            ' the culture of the machine running this code.
            rs = MTMRenewalDate.ToShortDateString
        Else
            rs = ""
        End If

        Return UpdateUserDefinedField(RestURL, APIToken, TenantID, TenantUDFIDMTMRenewalDate, rs)

    End Function
    ''' <summary>
    ''' Reads a tenant's transactions and lays them out as a ledger: each row splits the signed
    ''' Amount into a Charge or a Payment column and carries a running Balance computed here from
    ''' the rows in the order received.
    ''' </summary>
    Public Function GetTenantRegister(RestURL As String, APIToken As String, TenantID As Integer) As DataTable
        Dim rm As New RentManagerAPIHelper
        Dim pdr As New PFDataResponse

        Dim d As New DataTable
        Dim rmResp As RMAPIResponse

        ' Ascending date order is required because Balance is accumulated row by row below; any
        ' other order would give balances that do not match the date sequence.
        Dim RestUtility As String = String.Concat("/Tenants/", TenantID.ToString(), "/Transactions", "?orderingOptions=TransactionDateAsc&fields=AccountID,Amount,Comment,Description,ID,PropertyID,RunningTotal,TransactionDate,TransactionType,UnitID")

        d.Columns.Add("TransactionType", GetType(String))
        d.Columns.Add("ID", GetType(Integer))
        d.Columns.Add("TenantID", GetType(Integer))
        d.Columns.Add("PropertyID", GetType(Integer))
        d.Columns.Add("UnitID", GetType(Integer))
        d.Columns.Add("TransactionDate", GetType(Date))
        d.Columns.Add("Type", GetType(String))
        d.Columns.Add("Comment", GetType(String))
        d.Columns.Add("Charge", GetType(Decimal))
        d.Columns.Add("Payment", GetType(Decimal))
        d.Columns.Add("Balance", GetType(Decimal))

        rmResp = rm.GetRentManagerData(RestURL, APIToken, RestUtility)

        pdr.ProcessRMAPIError(rmResp)

        ' On a non-zero return code or an empty body, the table is returned with its columns but
        ' no rows.
        If pdr.ReturnCode = 0 And Not String.IsNullOrEmpty(rmResp.ReturnData) Then
            Dim rAry As JArray = JArray.Parse(rmResp.ReturnData)

            Dim dr As DataRow
            Dim am As Decimal
            Dim bal As Decimal
            For Each jo As JObject In rAry

                dr = d.NewRow
                dr("TransactionType") = jo("TransactionType")
                dr("ID") = jo("ID")
                ' AccountID from the transaction is stored as the TenantID column.
                dr("TenantID") = jo("AccountID")
                dr("PropertyID") = jo("PropertyID")
                dr("UnitID") = jo("UnitID")
                dr("TransactionDate") = jo("TransactionDate")
                dr("Type") = jo("Description")
                dr("Comment") = jo("Comment")
                am = Convert.ToDecimal(jo("Amount"))
                ' Zero or positive amounts are charges and negative amounts are payments, shown as
                ' positive numbers; the other column stays DBNull. For amounts 100, -40 and 25 the
                ' rows show Charge 100 with Balance 100, Payment 40 with Balance 60, then Charge
                ' 25 with Balance 85.
                If am >= 0 Then
                    dr("Charge") = am
                Else
                    dr("Payment") = am * -1
                End If
                ' bal starts at zero on each call, so the Balance column is relative to the first
                ' transaction returned rather than to any opening balance.
                bal += am
                dr("Balance") = bal

                d.Rows.Add(dr)
            Next
        End If

        Return d
    End Function
    ''' <summary>
    ''' Reads a tenant's history entries ordered by HistoryDate, embedding the creating user so a
    ''' user name can be shown beside the user ID.
    ''' </summary>
    Public Function GetHistory(RestURL As String, APIToken As String, TenantID As Integer) As DataTable
        Dim rm As New RentManagerAPIHelper
        Dim pdr As New PFDataResponse

        Dim d As New DataTable
        Dim rmResp As RMAPIResponse

        Dim RestUtility As String = String.Concat("/Tenants/", TenantID.ToString(), "/History", "?embeds=CreateUser&orderingOptions=HistoryDate&fields=CreateUser.UserName,CreateUserID,HistoryDate,HistoryID,HistoryType,Note,ParentID")

        d.Columns.Add("Type", GetType(String))
        d.Columns.Add("ID", GetType(Integer))
        d.Columns.Add("TenantID", GetType(Integer))
        d.Columns.Add("Date", GetType(Date))
        d.Columns.Add("Description", GetType(String))
        d.Columns.Add("UserID", GetType(Integer))
        d.Columns.Add("User", GetType(String))

        rmResp = rm.GetRentManagerData(RestURL, APIToken, RestUtility)

        pdr.ProcessRMAPIError(rmResp)

        If pdr.ReturnCode = 0 And Not String.IsNullOrEmpty(rmResp.ReturnData) Then
            Dim rAry As JArray = JArray.Parse(rmResp.ReturnData)

            Dim dr As DataRow
            For Each jo As JObject In rAry

                dr = d.NewRow
                dr("Type") = jo("HistoryType")
                dr("ID") = jo("HistoryID")
                dr("TenantID") = jo("ParentID")
                dr("Date") = jo("HistoryDate")
                dr("Description") = jo("Note")
                dr("UserID") = jo("CreateUserID")
                ' When the embedded user object is absent, the User column stays DBNull rather
                ' than failing.
                If Not IsNothing(jo("CreateUser")) Then
                    dr("User") = jo("CreateUser")("Username")
                End If

                d.Rows.Add(dr)
            Next
        End If

        Return d
    End Function

    ''' <summary>
    ''' Serializes the current Tenants instance itself and posts it to the tenant collection, so
    ''' whatever this object's properties hold at call time is what gets sent.
    ''' </summary>
    Public Function EditTenant(RestURL As String, APIToken As String, FieldsToSave As String) As PFDataResponse
        Dim pdr As New PFDataResponse
        Dim rm As New RentManagerAPIHelper
        Dim rmResp As RMAPIResponse

        Dim JSONToSave As String
        Dim RestUtility As String

        Dim JsonSettings = New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified}
        JSONToSave = JsonConvert.SerializeObject(Me, JsonSettings)


        ' FieldsToSave is appended to the fields option unchanged, so the caller must pass a ready
        ' comma-separated list of field names.
        RestUtility = "/Tenants" & "?embeds=UserDefinedValues" & "&fields=" & FieldsToSave

        rmResp = rm.PostRentManagerData(RestURL, APIToken, RestUtility, JSONToSave)

        pdr.ProcessRMAPIError(rmResp)

        Return pdr

    End Function

    'BT-591
    Public Function AddTenantHistoryNote(RestURL As String, APIToken As String, History As History) As PFDataResponse
        ' Overload that posts a History built by the caller. The target path comes from
        ' History.ParentID, so that must already hold the tenant ID; the date and other values are
        ' sent as the caller set them.
        Dim pdr As New PFDataResponse
        Dim rm As New RentManagerAPIHelper
        Dim rmResp As RMAPIResponse

        Dim JSONToSave As String
        Dim RestUtility As String

        Dim JsonSettings = New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified}
        JSONToSave = JsonConvert.SerializeObject(History, JsonSettings)

        RestUtility = "/Tenants/" & History.ParentID.ToString & "/HistoryNotes"

        rmResp = rm.PostRentManagerData(RestURL, APIToken, RestUtility, JSONToSave)

        pdr.ProcessRMAPIError(rmResp)

        Return pdr
    End Function

    ''' <summary>
    ''' Sends one text to every phone number that GetPhoneNumbersForTenant returns for the tenant,
    ''' with the three flags narrowing that list, and returns one TextResponse per number in table
    ''' order pairing the send status with the contact name and display number.
    ''' </summary>
    Public Function SendText(RestURL As String, APIToken As String, TenantID As Integer, TextMessage As String, Optional PrimaryContactOnly As Boolean = False, Optional PrimaryPhoneNumberOnly As Boolean = False, Optional TextableNumbersOnly As Boolean = False) As List(Of TextMessage.TextResponse)
        Dim tDT As DataTable
        Dim tPFResp As PFDataResponse
        Dim PhoneNumber As String
        Dim DisplayPhoneNumber As String
        Dim ContactLastName As String
        Dim ContactFirstName As String
        Dim TM As TextMessage
        Dim TRList As List(Of TextMessage.TextResponse)
        Dim TR As TextMessage.TextResponse

        tDT = GetPhoneNumbersForTenant(RestURL, APIToken, TenantID, PrimaryContactOnly, PrimaryPhoneNumberOnly, TextableNumbersOnly)

        TM = New TextMessage

        TRList = New List(Of TextMessage.TextResponse)

        ' When the lookup returns no rows, no text is sent and the returned list is empty.
        For Each dr As DataRow In tDT.Rows

            ' The stripped number is what gets dialled; the formatted number is kept only for
            ' display in the response.
            PhoneNumber = dr("StrippedPhoneNumber")
            DisplayPhoneNumber = dr("PhoneNumber") 'This doesn't need to be stripped because if the RM version does not need to be stripped, then the KM version does, after load

            ContactFirstName = dr("ContactFirstName")
            ContactLastName = dr("ContactLastName")

            ' Each send gets its own status object, so one number's failure is recorded in its own
            ' entry and the loop moves on to the next row.
            tPFResp = TM.SendText(RestURL, APIToken, TenantID, ParentTypeTenant, PhoneNumber, TextMessage)

            TR = New TextMessage.TextResponse
            TR.PFDataRsp = tPFResp
            TR.Name = FullNameFormatter.Default(ContactFirstName, ContactLastName)
            TR.PhoneNumber = DisplayPhoneNumber
            TRList.Add(TR)
            TR = Nothing
        Next

        Return TRList

    End Function

    ''' <summary>
    ''' Finds the tenant behind a make-ready post by first fetching the lease for the post and then
    ''' the tenant named on it. The result has at most one row; it stays empty when the lease lookup
    ''' returns no rows or more than one, or when the tenant lookup does not return exactly one row.
    ''' </summary>
    Public Function GetTenantForMakeReady(RestURL As String, APIToken As String, MakeReadyPostID As Integer) As DataTable
        Dim d As New DataTable
        Dim dr As DataRow

        'Retrieve from Leases
        'Retrieve from Tenants
        'Fold these into d

        d.Columns.Add("MakeReadyPostID", GetType(Integer))
        d.Columns.Add("TenantID", GetType(Integer))
        d.Columns.Add("Name", GetType(String))


        Dim pLeases As New Leases
        Dim dtt As DataTable
        dtt = pLeases.GetLeaseForMakeReady(RestURL, APIToken, MakeReadyPostID)

        If dtt.Rows.Count = 1 Then
            Dim TenantID = dtt(0)("TenantID")
            Dim ptt As New Tenants
            Dim dttt As DataTable = ptt.GetTenant(RestURL, APIToken, TenantID)

            If dttt.Rows.Count = 1 Then
                dr = d.NewRow
                dr("MakeReadyPostID") = MakeReadyPostID
                dr("TenantID") = dttt(0)("TenantID")
                dr("Name") = dttt(0)("Name")
                d.Rows.Add(dr)
            End If

        End If


        Return d
    End Function

    ''' <summary>
    ''' Fetches a single tenant by ID; the reply is one JSON object rather than an array, so the
    ''' table holds at most one row.
    ''' </summary>
    Public Function GetTenant(RestURL As String, APIToken As String, TenantID As Integer) As DataTable
        Dim rm As New RentManagerAPIHelper
        Dim pdr As New PFDataResponse

        Dim d As New DataTable
        Dim rmResp As RMAPIResponse

        Dim RestUtility As String = String.Concat("/Tenants/", TenantID.ToString(), "?fields=LastName", ",", "TenantID", ",", "FirstName", ",", "Name")

        d.Columns.Add("TenantID", GetType(Integer))
        d.Columns.Add("FirstName", GetType(String))
        d.Columns.Add("LastName", GetType(String))
        d.Columns.Add("Name", GetType(String))

        rmResp = rm.GetRentManagerData(RestURL, APIToken, RestUtility)

        pdr.ProcessRMAPIError(rmResp)

        If pdr.ReturnCode = 0 And Not String.IsNullOrEmpty(rmResp.ReturnData) Then
            Dim jo As JObject = JObject.Parse(rmResp.ReturnData)

            Dim dr As DataRow = d.NewRow
            dr("TenantID") = jo("TenantID")
            dr("FirstName") = jo("FirstName")
            dr("LastName") = jo("LastName")
            dr("Name") = jo("Name")

            d.Rows.Add(dr)
        End If

        Return d

    End Function
    ''' <summary>
    ''' Lists tenants with first, last and formatted full name. ActiveOnly, the default, adds a
    ''' filter for status Current, and passing False returns tenants of every status.
    ''' </summary>
    Public Function GetTenants(RestURL As String, APIToken As String, Optional ActiveOnly As Boolean = True) As DataTable
        Dim rm As New RentManagerAPIHelper
        Dim pdr As New PFDataResponse

        Dim d As New DataTable
        Dim rmResp As RMAPIResponse

        Dim RestUtility As String = String.Concat("/Tenants?fields=FirstName,LastName,TenantID", If(ActiveOnly, "&filters=Status,eq,Current", String.Empty))

        d.Columns.Add("TenantID", GetType(Integer))
        d.Columns.Add("FirstName", GetType(String))
        d.Columns.Add("LastName", GetType(String))
        d.Columns.Add("FullName", GetType(String))

        rmResp = rm.GetRentManagerData(RestURL, APIToken, RestUtility)

        pdr.ProcessRMAPIError(rmResp)

        If pdr.ReturnCode = 0 And Not String.IsNullOrEmpty(rmResp.ReturnData) Then
            Dim rAry As JArray = JArray.Parse(rmResp.ReturnData)

            Dim dr As DataRow
            For Each jo As JObject In rAry

                dr = d.NewRow
                dr("TenantID") = jo("TenantID")
                dr("FirstName") = jo("FirstName")
                dr("LastName") = jo("LastName")
                dr("FullName") = FullNameFormatter.Default(jo("FirstName").ToString, jo("LastName").ToString)

                d.Rows.Add(dr)
            Next
        End If

        ' Sorting through a DataView and calling ToTable returns a new table whose rows are
        ' physically in FullName order, so callers can read rows by index without re-sorting.
        Dim view As New DataView(d)
        view.Sort = "FullName"

        Return view.ToTable()

    End Function
    ''' <summary>
    ''' Deletes one history note, addressed through both its parent tenant ID in the path and its
    ''' HistoryID in the ids option, so both must be set on the History passed in.
    ''' </summary>
    Public Function DeleteTenantHistoryNote(RestURL As String, APIToken As String, History As History) As PFDataResponse
        Dim pdr As New PFDataResponse
        Dim rm As New RentManagerAPIHelper
        Dim rmResp As RMAPIResponse

        Dim RestUtility As String

        RestUtility = String.Concat("/Tenants/", History.ParentID, "/HistoryNotes?ids=", History.HistoryID.ToString)

        rmResp = rm.DeleteRentManagerData(RestURL, APIToken, RestUtility)

        pdr.ProcessRMAPIError(rmResp)

        Return pdr
    End Function
    ''' <summary>
    ''' Joins the TenantID of each list item with commas for use inside an API "in" filter; IDs 5,
    ''' 12 and 7 give "5,12,7", and an empty list gives an empty string.
    ''' </summary>
    Public Shared Function ConvertTenantListToString(TenantList As List(Of Tenants)) As String
        Dim sb As String = String.Empty

        For Each t As Tenants In TenantList
            sb &= t.TenantID.ToString & ","
        Next
        ' The loop leaves one trailing comma after the last ID, which TrimEnd removes.
        If sb.Length > 0 Then
            sb = sb.TrimEnd(",")
        End If

        Return sb

    End Function
    ''' <summary>
    ''' Looks tenants up by their display ID through a filter rather than a path, so the reply is an
    ''' array and the table can hold zero, one or several rows.
    ''' </summary>
    Public Function GetTenantForTenantDisplayID(RestURL As String, APIToken As String, TenantDisplayID As Integer) As DataTable
        Dim rm As New RentManagerAPIHelper
        Dim pdr As New PFDataResponse

        Dim d As New DataTable
        Dim rmResp As RMAPIResponse

        Dim RestUtility As String = "/Tenants?filters=TenantDisplayID,eq,{0}&fields=FirstName,LastName,Name,TenantDisplayID,TenantID"

        RestUtility = String.Format(RestUtility, TenantDisplayID.ToString)

        d.Columns.Add("TenantID", GetType(Integer))
        d.Columns.Add("TenantDisplayID", GetType(Integer))
        d.Columns.Add("Name", GetType(String))
        d.Columns.Add("FirstName", GetType(String))
        d.Columns.Add("LastName", GetType(String))

        rmResp = rm.GetRentManagerData(RestURL, APIToken, RestUtility)

        pdr.ProcessRMAPIError(rmResp)

        If pdr.ReturnCode = 0 And Not String.IsNullOrEmpty(rmResp.ReturnData) Then
            Dim rAry As JArray = JArray.Parse(rmResp.ReturnData)

            Dim dr As DataRow
            For Each jo As JObject In rAry

                dr = d.NewRow
                dr("TenantID") = jo("TenantID")
                dr("TenantDisplayID") = jo("TenantDisplayID")
                dr("Name") = jo("Name") 'Entity name
                dr("FirstName") = jo("FirstName")
                dr("LastName") = jo("LastName")

                d.Rows.Add(dr)
            Next
        End If

        Return d

    End Function

    ''' <summary>
    ''' Collects a tenant's e-mail addresses and text-ready phone numbers from its embedded
    ''' contacts, keeping only the kinds listed in supportedCommTypes. When that list is null or
    ''' empty, no contacts are read and the value list is empty, but the return code and error
    ''' message are still those of the API call.
    ''' </summary>
    Public Function GetTenantComms(RestURL As String, APIToken As String, TenantId As Integer, supportedCommTypes As IList(Of Alvinex.Core.CommType)) As PFDataResponse(Of TenantComm)
        Dim rm As New RentManagerAPIHelper

        Dim RestUtility As String
        Dim rmResp As RMAPIResponse

        Dim pfDataResponse As New PFDataResponse()
        Dim pfDataResponseReturn As New PFDataResponse(Of TenantComm)()

        ' This anonymous object serves only as a shape for DeserializeAnonymousType, which fills a
        ' new instance with TenantID, FirstName, LastName and the Contacts list; its starting
        ' values are not used.
        Dim result = New With {.TenantID = 0, .FirstName = String.Empty, .LastName = String.Empty, .Contacts = New List(Of Contact)}

        RestUtility = $"/Tenants/{TenantId}?embeds=Contacts.PhoneNumbers&fields=TenantID,FirstName,LastName,Contacts.Email,Contacts.PhoneNumbers.PhoneNumber,Contacts.PhoneNumbers.StrippedPhoneNumber,Contacts.PhoneNumbers.IsTextReady"

        rmResp = rm.GetRentManagerData(RestURL, APIToken, RestUtility)

        pfDataResponse.ProcessRMAPIError(rmResp)

        Dim tenantComms As New List(Of TenantComm)

        If supportedCommTypes IsNot Nothing AndAlso supportedCommTypes.Count > 0 _
            AndAlso (pfDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(rmResp.ReturnData)) Then
            Dim response = JsonConvert.DeserializeAnonymousType(pfDataResponse.ReturnDataAsJSON, result)

            If response IsNot Nothing Then
                For Each tenantContact As Contact In response.Contacts
                    If Not String.IsNullOrEmpty(tenantContact.Email) _
                        AndAlso supportedCommTypes.Contains(CommType.Email) Then
                        ' A contact's Email may hold several addresses separated by semicolons;
                        ' two such addresses give two Email entries, each with the text between
                        ' the separators.
                        Dim emails() As String = tenantContact.Email.Split(";")
                        For Each email As String In emails

                            tenantComms.Add(New TenantComm With {.CommType = CommType.Email, .Value = email})
                        Next

                    End If
                    If tenantContact.PhoneNumbers IsNot Nothing _
                        AndAlso supportedCommTypes.Contains(CommType.Text) Then
                        For Each contactPhone As PhoneNumber In tenantContact.PhoneNumbers
                            ' Only numbers flagged IsTextReady become Text entries, and they carry
                            ' the stripped form of the number.
                            If contactPhone.IsTextReady Then

                                tenantComms.Add(New TenantComm With {.CommType = CommType.Text, .Value = contactPhone.StrippedPhoneNumber})
                            End If
                        Next

                    End If

                Next
            End If

        End If

        ' The typed response copies the status of the untyped one, so callers check ReturnCode
        ' before trusting ValueList.
        pfDataResponseReturn.ReturnCode = pfDataResponse.ReturnCode
        pfDataResponseReturn.ErrorMessage = pfDataResponse.ErrorMessage
        pfDataResponseReturn.ValueList = tenantComms

        Return pfDataResponseReturn

    End Function


    ''' <summary>
    ''' Fetches several tenants by display ID in one POST to the search endpoint, with an "in"
    ''' filter built from the list; IDs 101 and 102 give "TenantDisplayID,in,(101,102)". The
    ''' helper's typed call returns a PFDataResponse(Of Tenants) directly, so no separate
    ''' ProcessRMAPIError step is needed.
    ''' </summary>
    Public Function GetTenantsForTenantDisplayIDs(RestURL As String, APIToken As String, TenantDisplayIDs As List(Of Integer)) As PFDataResponse(Of Tenants)
        Dim rm As New RentManagerAPIHelper
        Dim pdr As New PFDataResponse

        Dim rmResp As PFDataResponse(Of Tenants)

        Dim RestUtility As String = "/Tenants/Search"

        Dim RestActionStr As New RentManagerAPIHelper.GetOptionsModel With
            {
                .FilterExpression = "TenantDisplayID,in,(" & String.Join(",", TenantDisplayIDs.Select(Function(x As Integer)
                                                                                                          Return x.ToString
                                                                                                      End Function).ToArray) & ")",
                .Fields = "FirstName,LastName,Name,TenantDisplayID,TenantID",
                .PageSize = -1,
                .PageNumber = -1,
                .Embeds = String.Empty
            }


        rmResp = rm.PostRentManagerData(Of Tenants)(RestURL, APIToken, RestUtility, RestActionStr)


        Return rmResp
    End Function

    ''' <summary>
    ''' Reads the tenant address types and returns them as a new table ordered by their SortOrder
    ''' value.
    ''' </summary>
    Public Function GetTenantAddressTypes(RestURL As String, APIToken As String) As DataTable
        Dim rm As New RentManagerAPIHelper
        Dim pdr As New PFDataResponse

        Dim d As New DataTable
        Dim rmResp As RMAPIResponse

        Dim RestUtility As String = "/Tenants/AddressTypes"

        d.Columns.Add("AddressTypeID", GetType(Integer))
        d.Columns.Add("Name", GetType(String))
        d.Columns.Add("Description", GetType(String))
        d.Columns.Add("SortOrder", GetType(Integer))

        rmResp = rm.GetRentManagerData(RestURL, APIToken, RestUtility)

        pdr.ProcessRMAPIError(rmResp)

        If pdr.ReturnCode = 0 And Not String.IsNullOrEmpty(rmResp.ReturnData) Then
            Dim rAry As JArray = JArray.Parse(rmResp.ReturnData)

            Dim dr As DataRow
            For Each jo As JObject In rAry

                dr = d.NewRow
                dr("AddressTypeID") = jo("AddressTypeID")
                dr("Name") = jo("Name")
                dr("Description") = jo("Description")
                dr("SortOrder") = jo("SortOrder")

                d.Rows.Add(dr)
            Next
        End If

        Dim view As New DataView(d)
        view.Sort = "SortOrder"

        Return view.ToTable()

    End Function

#Region "User Defined Fields"

    ''' <summary>
    ''' Fetches user-defined field values for many tenants in batches of 200 tenant IDs, each
    ''' request filtering on the batch's tenants and on every requested field ID, and gathers all
    ''' batches into one list. For 450 tenants there are three requests of 200, 200 and 50 IDs. With
    ''' no tenants or no field IDs, no request is made and an empty default response is returned.
    ''' </summary>
    Public Function GetUserDefinedValues(RestURL As String, APIToken As String, TenantIDs As List(Of Tenants), UserDefinedFieldIDs As List(Of UserDefinedFields)) As PFDataResponse
        Dim rm As New RentManagerAPIHelper

        Dim RestUtility As String
        Dim rmResp As PFDataResponse(Of UdfsForGetUserDefinedValues)

        Dim rslt As New PFDataResponse(Of UdfsForGetUserDefinedValues)
        Dim dt As New DataTable

        Dim JSONToSave As String = String.Empty

        If TenantIDs IsNot Nothing AndAlso TenantIDs.Count > 0 AndAlso UserDefinedFieldIDs.Count > 0 Then

            Dim batchedTenantIDs As IEnumerable(Of IEnumerable(Of Tenants)) = TenantIDs.Batch(200)

            Dim udfValsAcrossTenantIDsAry As New List(Of UdfsForGetUserDefinedValues)
            Dim filterStr As String = String.Empty
            Dim restUtilityFiltered As String

            For Each TsegmentList In batchedTenantIDs
                ' The two conditions are joined by a semicolon so a value must match both a tenant
                ' in the batch and one of the requested fields.
                filterStr = "Tenant.TenantID,in,(" & Tenants.ConvertTenantListToString(TsegmentList) & ");" & "UserDefinedFieldID,in,(" & UserDefinedFields.ConvertUserDefinedFieldsListToString(UserDefinedFieldIDs) & ")"

                RestUtility = "/Tenants/UserDefinedValues?fields=UserDefinedValueID,UserDefinedFieldID,ParentID,Name,Value,DateValue,NumericValue"

                restUtilityFiltered = RestUtility & "&filters=" & filterStr

                rmResp = rm.GetRentManagerData(Of UdfsForGetUserDefinedValues)(RestURL, APIToken, restUtilityFiltered)

                ' A failed batch ends the loop, and its response, with its error, is what the
                ' method returns. A batch that succeeds without a value list adds nothing.
                If rmResp.ReturnCode <> 0 Then
                    ' If it fetches a response which is failed, it will return the value of rmResp
                    Exit For
                End If
                If rmResp.ValueList IsNot Nothing Then udfValsAcrossTenantIDsAry.AddRange(rmResp.ValueList)
            Next

            'BT-519 config
            If rmResp.ReturnCode = 0 AndAlso udfValsAcrossTenantIDsAry.Count <> 0 Then
                rmResp.ValueList = udfValsAcrossTenantIDsAry
                ' ReturnDataAsJSON is rebuilt from the merged list so it matches ValueList instead
                ' of holding only the last batch's body.
                JSONToSave = JsonConvert.SerializeObject(udfValsAcrossTenantIDsAry)
                rmResp.ReturnDataAsJSON = JSONToSave
            End If
        Else
            rmResp = rslt
        End If

        Return rmResp
    End Function

    ''' <summary>
    ''' Maps each row of GetUserDefinedFields to a UserDefinedFields object. The optional columns
    ''' are read as nullable types so DBNull becomes Nothing, while UserDefinedFieldID is read as a
    ''' plain Integer and must be present in every row.
    ''' </summary>
    Public Function GetUserDefinedFieldList(RestURL As String, APIToken As String) As IList(Of UserDefinedFields)
        Return GetUserDefinedFields(RestURL, APIToken).AsEnumerable.Select(Function(x As DataRow)
                                                                               Return New UserDefinedFields With
                                                                                {
                                                                                    .UserDefinedFieldID = x.Field(Of Integer)("UserDefinedFieldID"),
                                                                                    .Name = x.Field(Of String)("Name"),
                                                                                    .IsRequired = x.Field(Of Boolean?)("IsRequired"),
                                                                                    .FieldType = x.Field(Of String)("FieldType"),
                                                                                    .ComboList = x.Field(Of String)("ComboList"),
                                                                                    .DefaultValue = x.Field(Of String)("DefaultValue"),
                                                                                    .PrecisionValue = x.Field(Of Int32?)("PrecisionValue"),
                                                                                    .SortOrder = x.Field(Of Int32?)("SortOrder")
                                                                                }
                                                                           End Function).ToList
    End Function

    ''' <summary>
    ''' Requests only the fields whose parent type is Tenant, then lets
    ''' UserDefinedFields.CreateUserDefinedFieldDatatable turn the processed response into the
    ''' table, so the columns and error handling come from that method.
    ''' </summary>
    Public Function GetUserDefinedFields(RestURL As String, APIToken As String) As DataTable
        Dim rm As New RentManagerAPIHelper

        Dim RestUtility As String
        Dim rmResp As RMAPIResponse

        Dim rslt As New PFDataResponse
        Dim dt As DataTable

        RestUtility = "/UserDefinedFields?filters=ParentType,eq,Tenant&fields=DefaultValue,FieldType,Name,ParentType,SortOrder,UserDefinedFieldID,PrecisionValue"

        rmResp = rm.GetRentManagerData(RestURL, APIToken, RestUtility)

        rslt.ProcessRMAPIError(rmResp)

        Dim udf As New UserDefinedFields
        dt = udf.CreateUserDefinedFieldDatatable(rslt)

        Return dt
    End Function


#End Region

End Class
