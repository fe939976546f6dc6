' Models a charge record and wraps the calls that create, edit, delete and query charges, either
' over a REST API through RentManagerApiHelper or directly against a MySQL database through
' MySQLHelper. The write methods serialize charges to JSON and post or delete them, then let
' PFDataResponse.ProcessRMAPIError turn the reply into a return code and payload. The API read
' methods build filter strings of "Field,operator,value" terms joined by semicolons, while the
' database reads build raw SQL text. Results come back either as DataTables or as data carried on
' a PFDataResponse. Nested types carry filter options and a move-in payload, and
' ChargeAllocationStatus picks the allocation filter for tenant queries.
Imports Alvinex.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Charge
    ''' <summary>
    ''' GetCharges sends this text as the account type for RentManagerEntityType.Tenant, while
    ''' Prospect and Owner use inline literals.
    ''' </summary>
    Public Const AccountTypeTenant = "Customer"

    Public Property ID As Integer
    Public Property ChargeID As Integer
    Public Property AccountID As Integer
    Public Property UnitID As Integer
    Public Property PropertyID As Integer
    Public Property ChargeTypeID As Integer
    Public Property Amount As Decimal
    Public Property AmountAllocated As Decimal
    Public Property Comment As String
    Public Property TransactionDate As Date
    Public Property AccountType As String
    ''' <summary>
    ''' Unit, Property and ChargeType can be filled with embedded data when GetCharges requests the
    ''' matching Include flags. EditCharge serializes them along with the rest of the instance.
    ''' </summary>
    Public Property Unit As Units
    Public Property [Property] As Properties
    Public Property ChargeType As ChargeType


    ''' <summary>
    ''' Filled only when GetCharges is called with IncludeAllocations set. EditCharge sends it too,
    ''' because it serializes the whole object.
    ''' </summary>
    Public Property Allocations As List(Of Allocation)

    Public Property MetaTag As String


    ''' <summary>
    ''' Serializes this whole instance and posts it to /Charges. FieldsToSave is appended to the
    ''' query string as given, so it must already be a comma-separated field list. The outcome is
    ''' only the return code and error data set by ProcessRMAPIError.
    ''' </summary>
    Public Function EditCharge(RestURL As String, APIToken As String, FieldsToSave As String) As PFDataResponse

        Dim ReturnData As New PFDataResponse

        Dim RMAPIHelper As New RentManagerApiHelper
        Dim RentManagerResponse As RMAPIResponse


        ' Unspecified handling writes dates without a Z or offset suffix, so TransactionDate is
        ' sent as the date and time it holds.
        Dim Params As New JsonSerializerSettings With {
            .DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        }
        Dim DataJSON = JsonConvert.SerializeObject(Me, Params)

        Dim RMEndPoint As String = "/Charges?fields=" & FieldsToSave

        RentManagerResponse = RMAPIHelper.PostRentManagerData(RestURL, APIToken, RMEndPoint, DataJSON, Nothing)
        ReturnData.ProcessRMAPIError(RentManagerResponse, False)

        Return ReturnData
    End Function

    ''' <summary>
    ''' Works like EditCharge but serializes the list it is given as a JSON array. It does not use
    ''' the instance it is called on.
    ''' </summary>
    Public Function EditCharges(RestURL As String, APIToken As String, Charges As List(Of Charge), FieldsToSave As String) As PFDataResponse

        Dim ReturnData As New PFDataResponse

        Dim RMAPIHelper As New RentManagerApiHelper
        Dim RentManagerResponse As RMAPIResponse


        Dim Params As New JsonSerializerSettings With {
            .DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        }
        Dim DataJSON = JsonConvert.SerializeObject(Charges, Params)

        Dim RMEndPoint As String = "/Charges?fields=" & FieldsToSave

        RentManagerResponse = RMAPIHelper.PostRentManagerData(RestURL, APIToken, RMEndPoint, DataJSON, Nothing)
        ReturnData.ProcessRMAPIError(RentManagerResponse, False)

        Return ReturnData
    End Function

    ''' <summary>
    ''' Every delete option is always sent, so the defaults explicitly send False for each flag.
    ''' </summary>
    Public Function DeleteCharge(RestURL As String, APIToken As String, ChargeID As Integer, Optional IgnoreCOGSJournalImpacted As Boolean = False,
                                 Optional IgnoreHardClose As Boolean = False, Optional IgnorePostingRollbackWarning As Boolean = False,
                                 Optional IgnoreReconcileWarning As Boolean = False,
                                 Optional RollbackPosting As Boolean = False) As PFDataResponse

        Dim ReturnData As New PFDataResponse

        Dim RentManagerResponse As RMAPIResponse

        'Delete Charge using Rent Manager API

        Dim RMAPIHelper As New RentManagerApiHelper

        ' Builds each option as Name,Value with semicolons between them, using Boolean.ToString.
        ' For example, ChargeID 42 with all defaults gives
        ' "/Charges/42?deleteOptions=IgnoreCOGSJournalImpacted,False;IgnoreHardClose,False;IgnorePostingRollbackWarning,False;IgnoreReconcileWarning,False;RollbackPosting,False".
        Dim RMEndPoint As String = "/Charges/" & ChargeID.ToString() & "?deleteOptions=IgnoreCOGSJournalImpacted," & IgnoreCOGSJournalImpacted.ToString() & ";IgnoreHardClose," & IgnoreHardClose.ToString() &
            ";IgnorePostingRollbackWarning," & IgnorePostingRollbackWarning.ToString() & ";IgnoreReconcileWarning," & IgnoreReconcileWarning.ToString() & ";RollbackPosting," & RollbackPosting.ToString()

        RentManagerResponse = RMAPIHelper.DeleteRentManagerData(RestURL, APIToken, RMEndPoint)

        ReturnData.ProcessRMAPIError(RentManagerResponse, False)

        Return ReturnData

    End Function

    ''' <summary>
    ''' Queries the database directly, not the API. Both bounds are inclusive and are written as
    ''' yyyy-MM-dd text.
    ''' </summary>
    Public Function GetChargesForDateRange(ConnectionString As String, FromDate As Date, Optional ToDate As Date = Nothing) As DataTable

        Dim MySQLHelper As New MySQLHelper
        Dim ChargeData As DataTable

        Dim whereClause = "SELECT * from Charges C WHERE C.TransactionDate >= '" & FromDate.ToString("yyyy-MM-dd") & "' "
        ' An omitted ToDate is Date.MinValue, which equals Nothing, so the query has only a lower
        ' bound. Passing MinValue explicitly has the same effect.
        If ToDate <> Nothing Then
            whereClause &= "AND C.TransactionDate <= '" & ToDate.ToString("yyyy-MM-dd") & "' "
        End If

        ChargeData = MySQLHelper.GetDataTable(ConnectionString, whereClause)

        Return ChargeData

    End Function


    ''' <summary>
    ''' Inner-joins each charge to its account, to the user-defined value with field ID 160 (exposed
    ''' under the alias in the select), and to its charge type name. Only AccountType 2 and one
    ''' fixed transaction date are kept. Charges whose account has no such user-defined value are
    ''' dropped by the join.
    ''' </summary>
    Public Function GetRenvaroCharges(ConnectionString As String) As DataTable

        Dim MySQLHelper As New MySQLHelper

        Dim RenvaroCharges = "SELECT C.ChargeID, A.AccountID, UDV.UDFValue AS BuildiumID, A.Name AS Tenant, CT.Name AS ChargeType, C.Amount, C.Comment " &
         "From charges C " &
         "INNER Join accounts A ON C.AccountID = A.AccountID " &
         "INNER Join userdefinedvalues UDV ON A.AccountID = UDV.EntityKeyID And UDV.UserDefinedFieldID = 160 " &
         "INNER Join chargetypes CT ON C.ChargeTypeID = CT.ChargeTypeID " &
         "WHERE A.AccountType = 2 And C.TransactionDate = '2020-12-31' "

        Dim RenvaroChargeData As DataTable

        RenvaroChargeData = MySQLHelper.GetDataTable(ConnectionString, RenvaroCharges)

        Return RenvaroChargeData

    End Function

    ''' <summary>
    ''' Same query as GetRenvaroCharges plus Amount = 0, so its rows are a subset of that result.
    ''' </summary>
    Public Function GetRenvaroZeroCharges(ConnectionString As String) As DataTable

        Dim MySQLHelper As New MySQLHelper

        ' The joins and the date condition must stay identical to GetRenvaroCharges for the subset
        ' relationship in the summary to hold.
        Dim RenvaroCharges = "SELECT C.ChargeID, A.AccountID, UDV.UDFValue AS BuildiumID, A.Name AS Tenant, CT.Name AS ChargeType, C.Amount, C.Comment " &
         "From charges C " &
         "INNER Join accounts A ON C.AccountID = A.AccountID " &
         "INNER Join userdefinedvalues UDV ON A.AccountID = UDV.EntityKeyID And UDV.UserDefinedFieldID = 160 " &
         "INNER Join chargetypes CT ON C.ChargeTypeID = CT.ChargeTypeID " &
         "WHERE A.AccountType = 2 And C.TransactionDate = '2020-12-31' AND C.Amount = 0 "

        Dim RenvaroChargeData As DataTable

        RenvaroChargeData = MySQLHelper.GetDataTable(ConnectionString, RenvaroCharges)

        Return RenvaroChargeData

    End Function
    ''' <summary>
    ''' Gets charges for single or all owners
    ''' </summary>
    ''' <param name="RestURL"></param>
    ''' <param name="APIToken"></param>
    ''' <param name="OwnerID">Leave parameter off to get open receivables for ALL owners.
    ''' Otherwise pass in OwnerID to get open receivables for that owner</param>
    ''' <returns></returns>
    Public Function GetOpenOwnerCharges(RestURL As String, APIToken As String,
                                        Optional OwnerID As Integer = -1, Optional FromDate As Date = Nothing,
                                        Optional ToDate As Date = Nothing) As PFDataResponse

        Dim RMAPIHelper As New RentManagerApiHelper
        Dim RentManagerResponse As RMAPIResponse
        Dim ReturnData As New PFDataResponse
        Dim ChargeData As New DataTable

        ' The sentinel -1 leaves the path segment empty, giving "/Owners/OpenReceivables". OwnerID
        ' 17 gives "/Owners/17/OpenReceivables".
        Dim OwnerIDParameter As String = String.Empty
        If OwnerID <> -1 Then
            OwnerIDParameter = OwnerID.ToString() + "/"
        End If

        Dim Filters As String = String.Empty

        ' With both dates the result is
        ' "?filters=TransactionDate,ge,{from};TransactionDate,le,{to}", and with one date there is
        ' no separator. Dates use the unpadded yyyy/M/d form here, unlike the yyyy-MM-dd used by
        ' GetCharges.
        If FromDate <> Nothing Or ToDate <> Nothing Then
            Filters = "?filters="
            If FromDate <> Nothing Then
                Filters &= "TransactionDate,ge," + FromDate.ToString("yyyy/M/d")
                If ToDate <> Nothing Then Filters &= ";"
            End If
            If ToDate <> Nothing Then
                Filters &= "TransactionDate,le," + ToDate.ToString("yyyy/M/d")
            End If
        End If

        Dim RMEndpoint As String = "/Owners/" + OwnerIDParameter + "OpenReceivables" + Filters
        RentManagerResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, RMEndpoint)

        ReturnData.ProcessRMAPIError(RentManagerResponse, False)

        ' The schema is built whatever the API returned, so callers always get these columns. On
        ' failure or empty JSON the table simply has no rows.
        ChargeData.Columns.Add("ChargeID", Type.GetType("System.Int32"))
        ChargeData.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        ChargeData.Columns.Add("Property", Type.GetType("System.String"))
        ChargeData.Columns.Add("TransactionDate", Type.GetType("System.DateTime"))
        ChargeData.Columns.Add("Reference", Type.GetType("System.String"))
        ChargeData.Columns.Add("OwnerID", Type.GetType("System.Int32"))
        ChargeData.Columns.Add("Owner", Type.GetType("System.String"))
        ChargeData.Columns.Add("Description", Type.GetType("System.String"))
        ChargeData.Columns.Add("OriginalAmount", Type.GetType("System.Decimal"))
        ChargeData.Columns.Add("AmountPaid", Type.GetType("System.Decimal"))
        ChargeData.Columns.Add("AmountDue", Type.GetType("System.Decimal"))
        ChargeData.Columns.Add("CurrentPayment", Type.GetType("System.Decimal"))
        ChargeData.Columns.Add("Pay", Type.GetType("System.Boolean"))

        ' The payload must be a JSON array of objects. Each element is cast to JObject in the loop
        ' below.
        If ReturnData.ReturnCode = PFDataReturnCodes.Success And Not String.IsNullOrEmpty(ReturnData.ReturnDataAsJSON) Then

            Dim jArray As JArray = JArray.Parse(ReturnData.ReturnDataAsJSON)

            For Each obj As JObject In jArray
                Dim chargeDataDR As DataRow = ChargeData.NewRow()

                ' API fields are renamed into table columns: AccountID becomes OwnerID,
                ' AccountName becomes Owner, and PropertyShortName becomes Property.
                chargeDataDR("ChargeID") = obj("ChargeID")
                chargeDataDR("PropertyID") = obj("PropertyID")
                chargeDataDR("Property") = obj("PropertyShortName")
                chargeDataDR("TransactionDate") = obj("TransactionDate")
                chargeDataDR("OwnerID") = obj("AccountID")
                chargeDataDR("Owner") = obj("AccountName")
                chargeDataDR("Reference") = obj("Reference")
                chargeDataDR("Description") = obj("Description")
                chargeDataDR("OriginalAmount") = obj("OriginalAmount")
                ' The indexer returns Nothing only when the key is absent. In that case AmountPaid
                ' is stored as 0, and no other field gets a default.
                If IsNothing(obj("AmountPaid")) Then
                    chargeDataDR("AmountPaid") = 0
                Else
                    chargeDataDR("AmountPaid") = obj("AmountPaid")
                End If

                chargeDataDR("AmountDue") = obj("AmountDue")
                ' CurrentPayment and Pay are not API fields. They start at 0 and False so the
                ' caller can set them per row.
                chargeDataDR("CurrentPayment") = 0
                chargeDataDR("Pay") = False

                ChargeData.Rows.Add(chargeDataDR)
            Next

        End If

        ' The table is attached even when the call failed, alongside the error state from
        ' ProcessRMAPIError.
        ReturnData.ReturnDataAsDataTable = ChargeData

        Return ReturnData

    End Function

    ''' <summary>
    ''' A plain payload holding a subset of the Charge fields, with no behaviour of its own.
    ''' </summary>
    Public Class MoveInModel
        Public Property ChargeTypeID As Integer
        Public Property UnitID As Integer
        Public Property Amount As Decimal
        Public Property Comment As String
        Public Property TransactionDate As Date

    End Class

    ''' <summary>
    ''' Retrieves Charges for a list of Tenants based on a given AsOfDate.
    ''' </summary>
    ''' <param name="RestURL"></param>
    ''' <param name="APIToken"></param>
    ''' <param name="AsOfDate"></param>
    ''' <param name="AllocationStatus"></param>
    ''' <returns></returns>
    Public Function GetChargesForTenants(RestURL As String, APIToken As String, TenantIDs As List(Of Tenants),
                                         AsOfDate As Date, AllocationStatus As ChargeAllocationStatus) As PFDataResponse

        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim ReturnData As New PFDataResponse

        'Charge Info
        Dim Filters As String = $"TransactionDate,le,{AsOfDate.ToString("yyyy-MM-dd")};"

        ' If TenantIDs is Nothing, no request is made and an empty PFDataResponse is returned. An
        ' empty list still queries, but with no AccountID restriction.
        If TenantIDs IsNot Nothing Then
            If TenantIDs.Count > 0 Then
                ' The 'in' operator needs the ID list in parentheses, so the converter's output is
                ' wrapped.
                Filters &= "AccountID,in," & "(" & Tenants.ConvertTenantListToString(TenantIDs) & ")" & ";"
            End If

            ' ChargeAllocationStatus.All matches neither case, so it adds no allocation condition.
            Select Case AllocationStatus
                Case ChargeAllocationStatus.FullyAllocated
                    Filters &= "IsFullyAllocated,eq,true;"
                Case ChargeAllocationStatus.NotFullyAllocated
                    Filters &= "IsFullyAllocated,eq,false;"
            End Select

            ' Drops the trailing separator. With no tenants and All, only
            ' "TransactionDate,le,yyyy-MM-dd" remains.
            Filters = Filters.TrimEnd(";")

            Dim Endpoint As String = "/Charges/GetByPost"

            ' The prototype object fixes the shape and property types used for deserializing, with
            ' 0.0D making the amounts Decimal. Take(0) turns it into an empty, typed list to
            ' collect the pages.
            Dim anonymousObject = New With {.AccountID = 0, .ChargeTypeID = 0, .Amount = 0.0D, .AmountAllocated = 0.0D, .PropertyID = 0, .UnitID = 0}
            Dim ChargeList = {anonymousObject}.Take(0).ToList()
            ' This empty array only serves as the type template for DeserializeAnonymousType.
            Dim ChargeArray = ChargeList.ToArray()
            Dim pageNumber As Integer = 1
            ' Each request asks for up to 5000 charges, and the loop below follows the pages.
            Dim pageSize As Integer = 5000

            Dim GetOptions As New RentManagerApiHelper.GetOptionsModel With {
            .Filters = Filters,
            .Fields = "AccountID,ChargeTypeID,Amount,AmountAllocated,PropertyID,UnitID",
            .PageSize = pageSize}

            Dim ChargeResults As RMAPIResponse

            'Pull data from RM API until no more pages
            Do
                ' The same GetOptions object is reused, and only PageNumber changes between
                ' requests.
                GetOptions.PageNumber = pageNumber
                Dim DataJSON = JsonConvert.SerializeObject(GetOptions)

                ChargeResults = RMAPIHelper.PostRentManagerData(RestURL, APIToken, Endpoint, DataJSON, Nothing)
                ReturnData.ProcessRMAPIError(ChargeResults, True)

                ' ReturnDataAsJSON holds only the current page, so each page is appended to
                ' ChargeList before the next request overwrites it.
                If ReturnData.ReturnCode = PFDataReturnCodes.Success AndAlso Not String.IsNullOrEmpty(ReturnData.ReturnDataAsJSON) Then
                    ChargeList.AddRange(JsonConvert.DeserializeAnonymousType(ReturnData.ReturnDataAsJSON, ChargeArray))
                    pageNumber += 1
                End If
            Loop While ReturnData.ReturnCode = PFDataReturnCodes.Success AndAlso ChargeResults.Pagination.NextLink IsNot Nothing

            ' Replaces the last page's JSON with every collected row as one array. ReturnCode
            ' still reflects the last request, so a later page's failure can sit alongside earlier
            ' pages' data.
            If ChargeList.Count <> 0 Then
                ReturnData.ReturnDataAsJSON = JsonConvert.SerializeObject(ChargeList)
            Else
                ReturnData.ReturnDataAsJSON = String.Empty
            End If

        End If

        Return ReturnData

    End Function

    ''' <summary>
    ''' Posts the list to /Charges with no fields parameter, using the same date handling as
    ''' EditCharge.
    ''' </summary>
    Public Function CreateCharges(RestURL As String, APIToken As String, Charges As List(Of Charge)) As PFDataResponse

        Dim RMAPIHelper As New RentManagerApiHelper
        Dim ReturnData As New PFDataResponse

        Dim RMDataURL As String = "/Charges"

        ' Create the new charges in Rent Manager
        Dim JSONParams As New JsonSerializerSettings With {
            .DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        }
        Dim DataJSON = JsonConvert.SerializeObject(Charges, JSONParams)
        Dim RentManagerResponse As RMAPIResponse = RMAPIHelper.PostRentManagerData(RestURL, APIToken, RMDataURL, DataJSON, Nothing)

        ReturnData.ProcessRMAPIError(RentManagerResponse, False)

        Return ReturnData

    End Function
    ''' <summary>
    ''' Options for GetCharges. A Nothing or empty list adds no filter for that field, and a Nothing
    ''' date leaves that side of the range open.
    ''' </summary>
    Public Class ChargeFilterParameters

        Public Property PropertyIDs As List(Of Integer)
        Public Property FromDate As Date = Nothing
        Public Property ToDate As Date = Nothing
        ''' <summary>
        ''' Only Tenant, Prospect, Owner or NoValue are accepted. Any other value makes GetCharges
        ''' return -1001 without calling the API.
        ''' </summary>
        Public Property AccountType As RentManagerEntityType
        Public Property AccountIDs As List(Of Integer)
        Public Property ChargeIDs As List(Of Integer)
        Public Property ChargeTypeIDs As List(Of Integer)
        Public Property IncludeChargeTypeInfo As Boolean
        Public Property IncludePropertyInfo As Boolean
        Public Property IncludeUnitInfo As Boolean
        Public Property IncludeAllocations As Boolean
        ''' <summary>
        ''' False, the default, filters to charges that are not fully allocated. True adds no
        ''' allocation filter at all.
        ''' </summary>
        Public Property IsFullyAllocated As Boolean

    End Class

    Public Function GetCharges(RestURL As String, APIToken As String, Filter As ChargeFilterParameters) As PFDataResponse(Of Charge)

        Dim ReturnData As New PFDataResponse(Of Charge)

        Dim AccountTypeEntityString As String
        ' Maps the entity type to the API's account type text. NoValue maps to an empty string
        ' that is never used.
        Select Case Filter.AccountType
            Case RentManagerEntityType.Tenant
                AccountTypeEntityString = AccountTypeTenant
            Case RentManagerEntityType.Prospect
                AccountTypeEntityString = "Prospect"
            Case RentManagerEntityType.Owner
                AccountTypeEntityString = "Owner"
            Case RentManagerEntityType.NoValue
                AccountTypeEntityString = String.Empty
            Case Else
                ' Returns before any request, so the caller sees only this code and message.
                ReturnData.ReturnCode = -1001
                ReturnData.ErrorMessage = "Must use one of the following Account Types: Tenant, Prospect, Owner"
                Return ReturnData
        End Select

        ' NoValue adds no account type condition.
        Dim AccountTypeParameter As String = If(Filter.AccountType <> RentManagerEntityType.NoValue, "AccountType,eq," & AccountTypeEntityString & ";", String.Empty)

        Dim PropertyIDList As String = String.Empty
        If Filter.PropertyIDs IsNot Nothing AndAlso Filter.PropertyIDs.Count > 0 Then
            ' For example, PropertyIDs {3, 7} gives "PropertyID,in,(3,7);". The next three blocks
            ' follow the same pattern for their own fields.
            PropertyIDList = "PropertyID,in,(" + String.Join(",", Filter.PropertyIDs.Select(Function(x As Integer) x.ToString()).ToArray()) + ");"
        End If
        Dim AccountIDList As String = String.Empty
        If Filter.AccountIDs IsNot Nothing AndAlso Filter.AccountIDs.Count > 0 Then
            AccountIDList = "AccountID,in,(" + String.Join(",", Filter.AccountIDs.Select(Function(x As Integer) x.ToString()).ToArray()) + ");"
        End If
        Dim ChargeIDList As String = String.Empty
        If Filter.ChargeIDs IsNot Nothing AndAlso Filter.ChargeIDs.Count > 0 Then
            ChargeIDList = "ChargeID,in,(" + String.Join(",", Filter.ChargeIDs.Select(Function(x As Integer) x.ToString()).ToArray()) + ");"
        End If
        Dim ChargeTypeIDList As String = String.Empty
        If Filter.ChargeTypeIDs IsNot Nothing AndAlso Filter.ChargeTypeIDs.Count > 0 Then
            ChargeTypeIDList = "ChargeTypeID,in,(" + String.Join(",", Filter.ChargeTypeIDs.Select(Function(x As Integer) x.ToString()).ToArray()) + ");"
        End If
        Dim AllocationStatus As String = String.Empty
        If Filter.IsFullyAllocated = False Then
            AllocationStatus = "IsFullyAllocated,eq,false;"
        End If

        ' Both date bounds are inclusive and use yyyy-MM-dd. An unset date contributes nothing.
        Dim StartDate As String = If(Filter.FromDate <> Nothing, "TransactionDate,ge," & Filter.FromDate.ToString("yyyy-MM-dd") & ";", String.Empty)
        Dim EndDate As String = If(Filter.ToDate <> Nothing, "TransactionDate,le," & Filter.ToDate.ToString("yyyy-MM-dd") & ";", String.Empty)

        'filters support operators eq, ne, ge, lt, le, bw, bn, in, nin, ew, en, cn, and nc.
        ' transactionType (eq, ne, in, nin), comment (eq, ne, ew, en, cn, and nc), chargeTypeID, amount, and propertyID (eq, ne, ge, lt, le, bw, bn, in, and nin). 
        Dim FilterString As String = (StartDate & EndDate & AccountTypeParameter & PropertyIDList & AccountIDList & ChargeIDList & ChargeTypeIDList & AllocationStatus).TrimEnd(";")

        ' Each Include flag adds a nested field selection here and the matching embed name in
        ' EmbedString, so the two must be changed together.
        Dim OptionalFields As String = (If(Filter.IncludeChargeTypeInfo, "ChargeType(Name,Description,GLAccountID,DefaultAmount,IsActive),", String.Empty) &
            If(Filter.IncludeUnitInfo, "Unit(Name),", String.Empty) &
            If(Filter.IncludeAllocations, "Allocations(AllocationID,PaymentID,ChargeID,PropertyID,Amount),", String.Empty) &
            If(Filter.IncludePropertyInfo, "Property(PropertyID,Name,ShortName),", String.Empty)).TrimEnd(",")

        ' The base field list is always requested, and the optional nested selections are appended
        ' after UnitID.
        Dim FieldsString = $"AccountID,AccountType,Amount,AmountAllocated,ChargeID,ChargeTypeID,Comment,PropertyID,Reference,TransactionDate,TransactionType,UnitID,{OptionalFields}"

        ' Trailing commas are trimmed so the embed list has no empty last entry. With no Include
        ' flags it is an empty string.
        Dim EmbedString As String = ((If(Filter.IncludeChargeTypeInfo, "ChargeType,", String.Empty)) &
            (If(Filter.IncludeUnitInfo, "Unit,", String.Empty)) &
            (If(Filter.IncludeAllocations, "Allocations,", String.Empty)) &
            (If(Filter.IncludePropertyInfo, "Property,", String.Empty))).TrimEnd(",")

        'Get charges
        Dim RMAPIHelper As New RentManagerAPIHelper

        Dim RMEndpoint As String = "/Charges/Search"

        ' Everything is sent as a single search request with no paging loop, unlike
        ' GetChargesForTenants.
        Dim GetOptions As New RentManagerApiHelper.GetOptionsModel With {
        .Embeds = EmbedString,
        .FilterExpression = FilterString,
        .Fields = FieldsString,
        .PageNumber = -1,
        .PageSize = -1}

        ' The helper's response replaces the PFDataResponse created at the top, which is only kept
        ' on the early error return.
        ReturnData = RMAPIHelper.PostRentManagerData(Of Charge)(RestURL, APIToken, RMEndpoint, GetOptions)

        Return ReturnData

    End Function

    ''' <summary>
    ''' Used by GetChargesForTenants to choose the IsFullyAllocated condition. All adds none.
    ''' </summary>
    Public Enum ChargeAllocationStatus
        FullyAllocated
        NotFullyAllocated
        All
    End Enum

End Class
