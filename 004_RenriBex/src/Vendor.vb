' Wraps vendor records for a remote REST API, plus a few direct SQL lookups. Create serializes the
' Vendor instance itself as the POST body. The read methods build a resource path with a field
' list and filters, call RentManagerAPIHelper, check the response's ReturnCode through
' PFDataResponse and copy the JSON into DataTables. The 1099 and payment-method helpers all read
' row 0 of the table GetVendor returns, so a caller that already holds that table can skip another
' request. The credit card, phone and email lookups query the database directly through
' DataProvider or MySQLHelper instead of the API.
Imports System.Net
Imports Newtonsoft.Json
Imports Microsoft.Extensions.Logging
Imports System.Runtime.CompilerServices
Imports Alvinex.Core.BlobStorage

''' <summary>
''' Every public readable property below becomes a JSON field in the body Create posts, so renaming
''' or adding one changes the payload.
''' </summary>
Public Class Vendor
    Public Property VendorID As Integer
    Public Property Name As String
    Public Property Payee As String
    Public Property TaxID As String
    Public Property Is1099 As Boolean
    Public Property IsActive As Boolean
    Public Property IsPrivate As Boolean
    Public Property DefaultTermID As Integer                    'DefaultTermID Property SETS Payment Terms
    Public Property DefaultAccountID As Integer                 'DefaultAccountID Property SETS the "GL Account - Payment" AccountID that will be used for ALL Bills (Transactions) and AutoJournalEntries.
    Public Property PaymentMethod As String                     'Payment Method Property is AUTO MAINTAINED by the Bill (Transactions) and AutoJournalEntry API Method
    Public Property Comment As String
    ''' <summary>
    ''' Starts as an empty list, so Create's Count check works until a caller assigns Nothing.
    ''' </summary>
    Public Property Addresses As New List(Of Address)
    ''' <summary>
    ''' Create reads Contact.PhoneNumbers.Count, so both Contact and its PhoneNumbers list must be
    ''' non-Nothing before Create is called.
    ''' </summary>
    Public Property Contact As New Contact
    Public Property VendorProperties As New List(Of VendorPropertiesModel) 'Holds a list of all Properties for this Vendor
    ''' <summary>
    ''' Although read-only, it is still a public readable property, so JsonConvert writes it into
    ''' the Create body.
    ''' </summary>
    Public ReadOnly Property ParentTypeVendor As Integer = 6 'Always 6.
    ''' <summary>
    ''' Posts this object and asks for sub-resources to be embedded. VendorProperties is always
    ''' embedded; Addresses and Contact only when they hold entries. Example: one address and no
    ''' phone numbers gives "VendorProperties,Addresses," which is trimmed to
    ''' "/Vendors?embeds=VendorProperties,Addresses". No vendor data is read back; the caller gets
    ''' only the PFDataResponse.
    ''' </summary>
    Public Function Create(RestURL As String, APIToken As String) As PFDataResponse
        Dim RMAPI As New RentManagerAPIHelper
        Dim ResponseData As New PFDataResponse
        Dim Resource As String
        Dim JSONData As String
        Dim RMAPIResponse As RMAPIResponse
        ' Starts as Nothing; VB's &= treats Nothing as an empty string, so the first append works.
        Dim SubResources As String = Nothing
        SubResources &= "VendorProperties,"
        If Addresses.Count > 0 = True Then
            SubResources &= "Addresses,"
        End If
        If Contact.PhoneNumbers.Count > 0 = True Then
            ' This entry has no trailing comma because it comes last; TrimEnd below covers the
            ' cases where an earlier entry ends the list.
            SubResources &= "Contact,Contact.PhoneNumbers"
        End If
        SubResources = SubResources.TrimEnd(","c)
        Resource = "/Vendors" & "?embeds=" & SubResources
        ' With Unspecified, DateTime values in the payload are written without a time zone offset.
        Dim JSONSETTINGS As New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified}
        JSONData = JsonConvert.SerializeObject(Me, JSONSETTINGS)
        RMAPIResponse = RMAPI.PostRentManagerData(RestURL, APIToken, Resource, JSONData, Nothing)
        ResponseData.ProcessRMAPIError(RMAPIResponse, False)
        Return ResponseData
    End Function
    ''' <summary>
    ''' Returns one row per vendor with four columns, sorted by VendorName through a DataView before
    ''' return. When ActiveOnly is True, a filterExpression limits the search to active vendors;
    ''' passing False drops the filter entirely.
    ''' </summary>
    Public Function GetVendors(RestURL As String, APIToken As String, Optional ActiveOnly As Boolean = True) As DataTable
        Dim RMAPI As New RentManagerAPIHelper
        Dim Resource As String
        Dim RMAPIResponse As PFDataResponse(Of VendorForGetVendors)
        Dim VendorDatatable As New DataTable
        Dim VendorDatarow As DataRow
        Resource = "/Vendors" &
            "/Search" &
              "?fields=Is1099,IsActive,Name,VendorID" &
           If(ActiveOnly = True, "&filterExpression=IsActive,eq,true", String.Empty)
        ' This typed overload fills ValueList directly, and ProcessRMAPIError is not called here.
        ' When ValueList is Nothing the table is returned with its columns but no rows.
        RMAPIResponse = RMAPI.GetRentManagerData(Of VendorForGetVendors)(RestURL, APIToken, Resource)
        VendorDatatable.Columns.Add("VendorID", Type.GetType("System.Int32"))
        VendorDatatable.Columns.Add("VendorName", Type.GetType("System.String"))
        VendorDatatable.Columns.Add("Is1099", Type.GetType("System.Boolean"))
        VendorDatatable.Columns.Add("IsActive", Type.GetType("System.Boolean"))
        If Not RMAPIResponse.ValueList Is Nothing Then
            For Each ListItem In RMAPIResponse.ValueList
                VendorDatarow = VendorDatatable.NewRow()
                VendorDatarow("VendorID") = ListItem.VendorID
                VendorDatarow("VendorName") = ListItem.Name
                VendorDatarow("Is1099") = ListItem.Is1099
                VendorDatarow("IsActive") = ListItem.IsActive
                VendorDatatable.Rows.Add(VendorDatarow)
            Next
        End If
        '==== FORCE Sort ===
        Return New DataView(VendorDatatable) With {.Sort = "VendorName "}.ToTable
    End Function
    ''' <summary>
    ''' Looks up a vendor by exact name equality and returns the first match, or Nothing when
    ''' nothing matches or the call fails. The name is URL-encoded so characters such as spaces and
    ''' ampersands stay inside the filter value, e.g. "Smith &amp; Co" becomes "Smith+%26+Co". Only
    ''' VendorID and Name are requested, so every other property of the returned Vendor keeps its
    ''' default.
    ''' </summary>
    Public Function FindVendorByName(RestURL As String, APIToken As String, VendorName As String) As Vendor
        Dim RMAPI As New RentManagerAPIHelper
        Dim ResponseData As New PFDataResponse
        Dim Resource As String
        Dim RMAPIResponse As RMAPIResponse
        Dim VendorList As New DataTable
        Dim VendorData As Vendor = Nothing
        Resource = String.Format("/Vendors" &
                "/Search" &
                  "?fields=VendorID,Name" &
                  "&filterExpression=Name,eq,{0}",
                  WebUtility.UrlEncode(VendorName))
        RMAPIResponse = RMAPI.GetRentManagerData(RestURL, APIToken, Resource)
        ResponseData.ProcessRMAPIError(RMAPIResponse, False)
        ' Deserializes only when ReturnCode is 0 and the body is not empty; otherwise VendorData
        ' stays Nothing.
        If ResponseData.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then
            ' The search endpoint returns a JSON array, so the body is read as a list;
            ' FirstOrDefault gives Nothing for an empty array.
            VendorData = JsonConvert.DeserializeObject(Of List(Of Vendor))(RMAPIResponse.ReturnData).FirstOrDefault()
        End If
        Return VendorData
    End Function
    ''' <summary>
    ''' Fetches one vendor by ID into a seven-column table holding zero or one row. IsVendor1099,
    ''' GetVendorPaymentMethod and GetVendorPaymentProperties read row 0 of this table. Two fields
    ''' are renamed on the way in: Name becomes VendorName and DefaultAccountID becomes
    ''' GLAccountDefaultID.
    ''' </summary>
    Public Function GetVendor(RestURL As String, APIToken As String, VendorID As Integer) As DataTable
        Dim RMAPI As New RentManagerAPIHelper
        Dim ResponseData As New PFDataResponse
        Dim Resource As String
        Dim RMAPIResponse As RMAPIResponse
        Dim VendorList As New DataTable
        Dim VendorDatarow As DataRow
        Resource = "/Vendors" &
        "/" & VendorID.ToString &
        "?fields=DefaultAccountID,DefaultTermID,Is1099,IsActive,Name,PaymentMethod,VendorID"
        RMAPIResponse = RMAPI.GetRentManagerData(RestURL, APIToken, Resource)
        ResponseData.ProcessRMAPIError(RMAPIResponse, False)
        ' The columns are added before the success check, so callers always see the same schema,
        ' even when no row follows.
        VendorList.Columns.Add("VendorID", Type.GetType("System.Int32"))
        VendorList.Columns.Add("VendorName", Type.GetType("System.String"))
        VendorList.Columns.Add("Is1099", Type.GetType("System.Boolean"))
        VendorList.Columns.Add("IsActive", Type.GetType("System.Boolean"))
        VendorList.Columns.Add("GLAccountDefaultID", Type.GetType("System.Int32"))
        VendorList.Columns.Add("PaymentMethod", Type.GetType("System.String"))
        VendorList.Columns.Add("DefaultTermID", Type.GetType("System.Int32"))
        If ResponseData.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then
            ' A fetch by ID returns a single JSON object rather than an array, so it is parsed as
            ' a JObject.
            Dim VendorJSON As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(RMAPIResponse.ReturnData)
            VendorDatarow = VendorList.NewRow()
            VendorDatarow("VendorID") = VendorJSON("VendorID")
            VendorDatarow("VendorName") = VendorJSON("Name")
            VendorDatarow("Is1099") = VendorJSON("Is1099")
            VendorDatarow("IsActive") = VendorJSON("IsActive")
            VendorDatarow("GLAccountDefaultID") = VendorJSON("DefaultAccountID")
            VendorDatarow("PaymentMethod") = VendorJSON("PaymentMethod")
            VendorDatarow("DefaultTermID") = VendorJSON("DefaultTermID")
            VendorList.Rows.Add(VendorDatarow)
        End If
        Return VendorList
    End Function
    ''' <summary>
    ''' Reads Is1099 from row 0 of a GetVendor table. It returns False for Nothing or an empty
    ''' table, so a failed lookup reads as "not 1099".
    ''' </summary>
    Public Function IsVendor1099(vendorDt As DataTable) As Boolean
        '==========================================================
        'Input: should be Vendor DT
        'RETURNS: Boolean (True if 1099)
        '==========================================================
        Dim Is1099 As Boolean
        If vendorDt IsNot Nothing Then
            If vendorDt.Rows.Count <> 0 Then
                Is1099 = vendorDt(0).Field(Of Boolean)("Is1099")
            Else
                Is1099 = False
            End If
        Else
            Is1099 = False
        End If
        Return Is1099
    End Function
    ''' <summary>
    ''' Makes one GetVendor request, then defers to the table overload.
    ''' </summary>
    Public Function IsVendor1099(RestURL As String, APIToken As String, VendorID As Integer) As Boolean
        '==========================================================
        'Input: VendorID
        'RETURNS: Boolean (True if 1099)
        '==========================================================
        Dim Is1099 As Boolean
        Dim vendorDt As DataTable = GetVendor(RestURL, APIToken, VendorID)
        Is1099 = IsVendor1099(vendorDt)
        Return Is1099
    End Function
    ''' <summary>
    ''' Reads PaymentMethod from row 0 of a GetVendor table. It returns "Check" when the table is
    ''' Nothing or empty. A DBNull value yields Nothing, because Field(Of String) maps DBNull to
    ''' Nothing.
    ''' </summary>
    Public Function GetVendorPaymentMethod(vendorDt As DataTable) As String
        '==========================================================
        'Input: pass in a Vendor DT
        'RETURNS: Payment Method (String)
        '==========================================================
        Dim PaymentMethod As String = "Check"  'Check is the Default for the DB
        If vendorDt IsNot Nothing Then
            If vendorDt.Rows.Count <> 0 Then
                PaymentMethod = vendorDt.Rows(0).Field(Of String)("PaymentMethod")
            End If
        End If
        Return PaymentMethod
    End Function
    ''' <summary>
    ''' Makes one GetVendor request, then defers to the table overload.
    ''' </summary>
    Public Function GetVendorPaymentMethod(RestURL As String, APIToken As String, VendorID As Integer) As String
        '==========================================================
        'Input:  VendorID
        'RETURNS: Payment Method (String)
        '==========================================================
        Dim vendorDt As DataTable = GetVendor(RestURL, APIToken, VendorID)
        Return GetVendorPaymentMethod(vendorDt)
    End Function
    ''' <summary>
    ''' Fetches the vendor once and feeds the same table to both table-based readers, avoiding the
    ''' two requests the ID-based overloads would make. Missing or failed data falls back to "Check"
    ''' and False.
    ''' </summary>
    Public Function GetVendorPaymentProperties(RestURL As String, APIToken As String, VendorID As Integer) As VendorPaymentProperties
        '==========================================================
        'Input:  VendorID (Integer)
        'RETURNS: VendorPaymentProperties
        '==========================================================
        Dim vendorDt As DataTable = GetVendor(RestURL, APIToken, VendorID)
        Return New VendorPaymentProperties With {.VendorID = VendorID, .PaymentMethod = GetVendorPaymentMethod(vendorDt), .Is1099 = IsVendor1099(vendorDt)}
    End Function
    ''' <summary>
    ''' Plain connection string form; passes Nothing for the bridge parameters.
    ''' </summary>
    Public Function GetVendorToPayCreditCard(ConnectionString As String, ClientID As Integer, CreditCardID As Integer) As Integer
        Return GetVendorToPayCreditCard(ConnectionString, Nothing, ClientID, CreditCardID)
    End Function
    ''' <summary>
    ''' Bridge form; passes Nothing for the connection string.
    ''' </summary>
    Public Function GetVendorToPayCreditCard(BridgeParams As DbBridgeConnectionParams, ClientID As Integer, CreditCardID As Integer) As Integer
        Return GetVendorToPayCreditCard(Nothing, BridgeParams, ClientID, CreditCardID)
    End Function
    ''' <summary>
    ''' Returns the VendorID stored on the ClientGLAccounts row matching both the client and the GL
    ''' account. If zero or several rows match, it returns -1, so callers must treat -1 as "no
    ''' vendor".
    ''' </summary>
    Private Function GetVendorToPayCreditCard(ConnectionString As String, BridgeParams As DbBridgeConnectionParams, ClientID As Integer, CreditCardID As Integer) As Integer
        '================================================================================================
        'Owner is always VendorID=1
        '       and ClientGLAccounts.ClientID Is always 1
        'NOTE: This looks directly into ClientGlAccounts to inspect what the VendorID is for a CC
        '================================================================================================
        Dim DP As New DataProvider
        Dim SQL As String
        Dim dt As DataTable
        Dim CreditCardVendorID As Integer = -1
        SQL = "SELECT GL.GLAccountID, GL.VendorID "
        SQL &= "From ClientGLAccounts GL "
        SQL &= "WHERE GL.ClientID = " & ClientID.ToString
        SQL &= " AND GL.GLAccountID = " & CreditCardID.ToString
        dt = DP.GetDataTable(ConnectionString, BridgeParams, SQL)
        If dt.Rows.Count <> 1 Then
            'Something is wrong always will return ONE row ==========
            CreditCardVendorID = -1
            '=======================================================
        Else
            CreditCardVendorID = CInt(dt(0)("VendorID"))
        End If
        Return CreditCardVendorID
    End Function
    ''' <summary>
    ''' Returns one row per contact and phone number pair for the vendor. It filters on EntityTypeID
    ''' = 8 and appends an AND condition for each optional flag; both flags together require a
    ''' number that is both primary and text-ready. Example: VendorID 42 with both flags ends the
    ''' SQL with "And V.VendorID = 42 AND P.IsPrimary = 1 AND P.IsTextReady = 1 ". Each fragment
    ''' ends in a space so the pieces never run together.
    ''' </summary>
    Public Function GetPhoneNumbersForVendor(ConnectionString As String, VendorID As Integer, Optional PrimaryPhoneNumberOnly As Boolean = False, Optional TextableNumbersOnly As Boolean = False) As DataTable
        Dim SQL As String
        Dim WhereClause As String = ""
        Dim MSH As New MySQLHelper
        SQL = "SELECT V.VendorID, A.Name, "
        SQL &= "C.NameLast, "
        SQL &= "P.PhoneNumberID, P.PhoneNumber, "
        SQL &= "P.IsPrimary, P.IsTextReady, "
        SQL &= "P.StrippedPhoneNumber "
        SQL &= "From vendors V "
        SQL &= "INNER Join accounts A ON A.AccountID = V.VendorID "
        ' Contacts match the vendor through EntityKeyID, so a vendor with several contacts
        ' produces rows for each of them.
        SQL &= "INNER Join contacts C ON V.VendorID = C.EntityKeyID "
        SQL &= "INNER Join phonenumbers P ON C.ContactID = P.EntityKeyID "
        SQL &= "WHERE P.EntityTypeID = 8 "
        SQL &= "And V.VendorID = " & VendorID.ToString & " "

        If PrimaryPhoneNumberOnly = True Then
            WhereClause &= "AND P.IsPrimary = 1 "
        End If
        If TextableNumbersOnly = True Then
            WhereClause &= "AND P.IsTextReady = 1 "
        End If
        SQL &= WhereClause

        Dim dt As DataTable
        dt = MSH.GetDataTable(ConnectionString, SQL)
        Return dt
    End Function
    ''' <summary>
    ''' Returns one row per contact whose EntityKeyID equals the VendorID, with the account name and
    ''' the contact's Email. An unknown VendorID gives an empty table.
    ''' </summary>
    Public Function GetEmailAddressForVendor(ConnectionString As String, VendorID As Integer) As DataTable
        Dim SQL As String
        Dim MSH As New MySQLHelper
        SQL = "SELECT V.VendorID, A.Name, "
        SQL &= "C.NameLast, "
        SQL &= "C.Email "
        SQL &= "From vendors V "
        SQL &= "INNER Join accounts A ON A.AccountID = V.VendorID "
        SQL &= "INNER Join contacts C ON V.VendorID = C.EntityKeyID "
        SQL &= "WHERE V.VendorID = " & VendorID.ToString & " "

        Dim dt As DataTable
        dt = MSH.GetDataTable(ConnectionString, SQL)
        Return dt
    End Function
    ''' <summary>
    ''' Loads the vendor address type lookup into a three-column table. The table has its columns
    ''' but no rows when ReturnCode is not 0 or the body is empty.
    ''' </summary>
    Public Function GetAddressTypes(RestURL As String, APIToken As String) As DataTable
        Dim RMAPI As New RentManagerAPIHelper
        Dim ResponseData As New PFDataResponse
        Dim Resource As String
        Dim RMAPIResponse As RMAPIResponse
        Dim DataTbl As New DataTable
        Dim dr As DataRow

        Resource = "/Vendors" &
        "/AddressTypes"

        RMAPIResponse = RMAPI.GetRentManagerData(RestURL, APIToken, Resource)
        ResponseData.ProcessRMAPIError(RMAPIResponse, False)
        DataTbl.Columns.Add("AddressTypeID", Type.GetType("System.Int32"))
        DataTbl.Columns.Add("Name", Type.GetType("System.String"))
        DataTbl.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        If ResponseData.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then
            Dim JSONArray As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JArray.Parse(RMAPIResponse.ReturnData)

            ' Every element of the array is cast to JObject, and its three fields are copied by
            ' name into a new row.
            For Each JToke As Newtonsoft.Json.Linq.JObject In JSONArray
                dr = DataTbl.NewRow()
                dr("AddressTypeID") = JToke("AddressTypeID")
                dr("Name") = JToke("Name")
                dr("SortOrder") = JToke("SortOrder")
                DataTbl.Rows.Add(dr)
            Next
        End If

        Return DataTbl
    End Function
    ''' <summary>
    ''' Same shape as GetAddressTypes, but for the phone number type lookup and its
    ''' PhoneNumberTypeID key.
    ''' </summary>
    Public Function GetPhoneNumberTypes(RestURL As String, APIToken As String) As DataTable
        Dim RMAPI As New RentManagerAPIHelper
        Dim ResponseData As New PFDataResponse
        Dim Resource As String
        Dim RMAPIResponse As RMAPIResponse
        Dim DataTbl As New DataTable
        Dim dr As DataRow

        Resource = "/Vendors" &
        "/PhoneNumberTypes"

        RMAPIResponse = RMAPI.GetRentManagerData(RestURL, APIToken, Resource)
        ResponseData.ProcessRMAPIError(RMAPIResponse, False)
        DataTbl.Columns.Add("PhoneNumberTypeID", Type.GetType("System.Int32"))
        DataTbl.Columns.Add("Name", Type.GetType("System.String"))
        DataTbl.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        If ResponseData.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then
            Dim JSONArray As Newtonsoft.Json.Linq.JArray = Newtonsoft.Json.Linq.JArray.Parse(RMAPIResponse.ReturnData)

            For Each JToke As Newtonsoft.Json.Linq.JObject In JSONArray
                dr = DataTbl.NewRow()
                dr("PhoneNumberTypeID") = JToke("PhoneNumberTypeID")
                dr("Name") = JToke("Name")
                dr("SortOrder") = JToke("SortOrder")
                DataTbl.Rows.Add(dr)
            Next
        End If

        Return DataTbl
    End Function
    ''' <summary>
    ''' Element type of VendorProperties; each entry serializes as an object carrying only
    ''' PropertyID.
    ''' </summary>
    Public Class VendorPropertiesModel
        Public Property PropertyID As Integer
    End Class

    ''' <summary>
    ''' Return type of GetVendorPaymentProperties, bundling the two per-vendor payment facts with
    ''' the ID that was asked for.
    ''' </summary>
    Public Class VendorPaymentProperties
        Public Property VendorID As Integer
        Public Property Is1099 As Boolean
        Public Property PaymentMethod As String
    End Class

    ''' <summary>
    ''' Deserialization target for GetVendors, with properties matching the four fields that search
    ''' requests.
    ''' </summary>
    Private Class VendorForGetVendors
        Public Property VendorID As Integer
        Public Property Name As String
        Public Property Is1099 As Boolean
        Public Property IsActive As Boolean
    End Class

    ''' <summary>
    ''' Adds a list of processing Document notes to a Vendor
    ''' </summary>
    ''' <param name="RestURL"></param>
    ''' <param name="APIToken"></param>
    ''' <param name="historyNoteAttachments"></param>
    ''' <returns>A list of HistoryAttachmentResults. Each entry includes attachment and note ids</returns>
    Public Async Function AddVendorHistoryNotes(BlobService As IBlobService, RestURL As String, APIToken As String, historyNoteAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
        ' The embeds ask the API to return the created attachments and their files with each note.
        ' The resource, the blob service and the note list are handed to
        ' RentManagerAttachNotesToHistory, and its results are returned unchanged.
        Dim resource As String = "/Vendors/HistoryNotes?embeds=HistoryAttachments,HistoryAttachments.File"
        Dim api As New RentManagerAttachNotesToHistory(BlobService, RestURL, APIToken, resource, historyNoteAttachments)
        Dim results As IList(Of HistoryAttachmentResult) = Await api.AddNotesToHistory()
        Return results
    End Function

End Class
