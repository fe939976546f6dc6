' Wraps the property-management REST API and a MySQL database to read, add, renew and edit leases,
' using the public properties as the JSON body for writes. Every REST method builds an endpoint
' with embeds, filters and fields, calls RentManagerAPIHelper, and passes the RMAPIResponse to
' PFDataResponse.ProcessRMAPIError. Read methods then copy the JSON into a DataTable whose columns
' are fixed in code, or into typed models when the search endpoint is used. AddLease and EditLease
' serialize the instance itself, so the caller fills its properties first. GetExpiredLeasesAndMTM
' skips the API and runs one SQL query directly.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RenriBex.Enums
Imports RenriBex.Common

''' <summary>
''' Lease record used both as a reader of lease data and as the request body for AddLease and
''' EditLease.
''' </summary>
Public Class Leases

#Region "Property Definitions"

  Public Property LeaseID As Integer
  Public Property PropertyID As Integer
  Public Property TenantID As Integer
  Public Property UnitID As Integer
  ''' <summary>
  ''' Date fields are not nullable, so an unset one holds Date.MinValue and is serialized with that
  ''' value.
  ''' </summary>
  Public Property MoveInDate As Date
  Public Property MoveOutDate As Date
  Public Property ExpectedMoveOutDate As Date
  ''' <summary>
  ''' Starts as an empty list, so serializing a lease with no renewals sends an empty array instead
  ''' of null.
  ''' </summary>
  Public Property LeaseRenewals As New List(Of LeaseRenew)

#End Region

#Region "Methods"


  ''' <summary>
  ''' Returns current lease(s) for specified tenant (should only ever be limited to at most 1 lease)
  ''' </summary>
  ''' <param name="TenantID"></param>
  ''' <returns></returns>
  Public Function GetCurrentLeasesForTenant(RestURL As String, APIToken As String, TenantID As Integer) As PFDataResponse
    Dim RMAPIHelper As New RentManagerAPIHelper
    Dim FilterExpression As String
    Dim ResponseDataTable As New DataTable
    Dim MoveInDate As Date
    Dim APIResponse As RMAPIResponse
    Dim PFResponse As New PFDataResponse

    ' Keeps leases of this tenant whose MoveOutDate passes the gen test against today; the embeds
    ' bring Property and Unit objects into each lease for the name columns below.
    FilterExpression = "/Leases?embeds=Property,Unit" &
                       "&filters=TenantID,eq," & TenantID & ";" &
                       "MoveOutDate,gen," & Year(Today) & "%2F" & Month(Today) & "%2F" & Day(Today)

    APIResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, FilterExpression)
    ' The False argument is passed to every ProcessRMAPIError call in this class; ReturnCode is
    ' read below to decide whether to parse.
    PFResponse.ProcessRMAPIError(APIResponse, False)

    ' The columns are added even when parsing is skipped, so callers can still bind to an empty
    ' table with the expected schema.
    ResponseDataTable.Columns.Add("LeaseID", Type.GetType("System.Int32"))
    ResponseDataTable.Columns.Add("MoveInDate", Type.GetType("System.DateTime"))
    ResponseDataTable.Columns.Add("PropertyID", Type.GetType("System.Int32"))
    ResponseDataTable.Columns.Add("UnitID", Type.GetType("System.Int32"))
    ResponseDataTable.Columns.Add("PropertyShortName", Type.GetType("System.String"))
    ResponseDataTable.Columns.Add("UnitName", Type.GetType("System.String"))
    ResponseDataTable.Columns.Add("LeaseFullName", Type.GetType("System.String"))


    '****************************************************
    '* Dataset parsing done only if rows are returned ***
    '****************************************************
    If PFResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then
      Dim JSONList As JArray = JArray.Parse(APIResponse.ReturnData)

      For Each JSONToken As JToken In JSONList
        Dim NewDataRow As DataRow = ResponseDataTable.NewRow

        ' CDate on the token gives a Date; that Date feeds both the MoveInDate column and the
        ' display name.
        MoveInDate = CDate(JSONToken("MoveInDate"))

        NewDataRow("LeaseID") = JSONToken("LeaseID")
        ' The short date string is written into a DateTime column, so the DataRow converts it back
        ' to a date.
        NewDataRow("MoveInDate") = MoveInDate.ToShortDateString
        Dim JSONProperty As JObject = CType(JSONToken("Property"), JObject)
        NewDataRow("PropertyID") = JSONProperty("PropertyID")
        NewDataRow("PropertyShortName") = JSONProperty("ShortName")

        Dim JSONUnit As JObject = CType(JSONToken("Unit"), JObject)
        NewDataRow("UnitID") = JSONUnit("UnitID")
        NewDataRow("UnitName") = JSONUnit("Name")

        ' Display label built as ShortName, a space, unit Name, " - " and the short move-in date,
        ' e.g. property "Oak" and unit "12" give "Oak 12 - " followed by the date.
        NewDataRow("LeaseFullName") = JSONProperty("ShortName").ToString & " " & JSONUnit("Name").ToString & " - " & MoveInDate.ToShortDateString

        ResponseDataTable.Rows.Add(NewDataRow)
      Next
      PFResponse.ReturnDataAsDataTable = ResponseDataTable
    End If

    Return PFResponse

  End Function

  ''' <summary>
  ''' Returns open leases whose latest renewal has ended, plus month-to-month ones without an end
  ''' date whose renewal date is missing or due, all judged on AsOfDate.
  ''' </summary>
  Public Function GetExpiredLeasesAndMTM(ConnectionString As String, AsOfDate As Date) As DataTable
    Dim LeaseList As DataTable
    Dim SQLQuery As String
    Dim MySQLHelper As New MySQLHelper

    ' The latest renewal is the LeaseRenewals row whose StartDate equals the lease's
    ' MAX(LR.StartDate); a null EndDate on it marks the row 'MTM', anything else 'Lease'.
    SQLQuery = "SELECT " &
               "if((SELECT LR2.EndDate " &
               "FROM LeaseRenewals LR2 " &
               "WHERE LR2.StartDate = MAX(LR.StartDate) AND LR2.ParentLeaseID = L.LeaseID) Is NULL, 'MTM', " &
               "'Lease') as AgreementType, " &
               "L.LeaseID, " &
               "E.EntityID AS PropertyID, " &
               "S.SubEntityID AS UnitID, " &
               "A.AccountID as TenantID, " &
               "E.ShortName as Property, " &
               "S.Name as Unit, " &
               "A.Name as Name, " &
               "Date(L.MoveInDate) AS MoveInDate, " &
               "Max(LR.StartDate) AS LeaseStartDate, " &
               " (SELECT LR2.EndDate " &
               "From LeaseRenewals LR2 " &
               "Where LR2.StartDate = MAX(LR.StartDate) And LR2.ParentLeaseID = L.LeaseID) AS LeaseEndDate, " &
               "Cast((SELECT UDV.UDFValue " &
               "From UserDefinedValues UDV " &
               "Where UDV.UserDefinedFieldID = 85 And UDV.EntityKeyID = A.AccountID) as Date) As MTMRenewalDate, " &
               "(SELECT sum(C.Amount - C.AmountAllocated) " &
               "From Charges C " &
               "Where C.AccountID = A.AccountID) as Balance, " &
               "COALESCE((SELECT UDV.UDFValue " &
               "From UserDefinedValues UDV " &
               "Where UDV.EntityKeyID = A.AccountID " &
               "And UDV.UserDefinedFieldID = 98), '') AS DelinquencyStatus, " &
               "(SELECT MR.Amount " &
               "From MarketRent MR " &
               "Where MR.UnitID = s.SubEntityID " &
               "And (MR.FromDate Is NULL Or MR.FromDate <= '" & AsOfDate.ToString("yyyy-MM-dd") & "') " &
               "And (MR.ToDate Is NULL Or MR.ToDate >= '" & AsOfDate.ToString("yyyy-MM-dd") & "')) AS MarketRent, " &
               "(SELECT SUM(RC.Amount) " &
               "From RecurringCharges RC " &
               "Where RC.ChargeTypeID In (2,60) " &
               "And (RC.FromDate Is NULL Or RC.FromDate <= '" & AsOfDate.ToString("yyyy-MM-dd") & "') " &
               "And (RC.ToDate Is NULL Or RC.ToDate >= '" & AsOfDate.ToString("yyyy-MM-dd") & "') " &
               "And  RC.EntityTypeID = 1 " &
               "And  RC.EntityKeyID = A.AccountID) AS RentCharges, " &
               "(SELECT SUM(RC.Amount) " &
               "From RecurringCharges RC " &
               "Where RC.ChargeTypeID = 54 " &
               "And (RC.FromDate Is NULL Or RC.FromDate <= '" & AsOfDate.ToString("yyyy-MM-dd") & "') " &
               "And (RC.ToDate Is NULL Or RC.ToDate >= '" & AsOfDate.ToString("yyyy-MM-dd") & "') " &
               "And  RC.EntityTypeID = 1 " &
               "And  RC.EntityKeyID = A.AccountID) AS MTMCharges, " &
               "(SELECT SUM(RC.Amount) " &
               "From RecurringCharges RC " &
               "Where RC.ChargeTypeID Not In (2,54,60) " &
               "And (RC.FromDate Is NULL Or RC.FromDate <= '" & AsOfDate.ToString("yyyy-MM-dd") & "') " &
               "And (RC.ToDate Is NULL Or RC.ToDate >= '" & AsOfDate.ToString("yyyy-MM-dd") & "') " &
               "And  RC.EntityTypeID = 1 " &
               "And  RC.EntityKeyID = A.AccountID) AS OtherCharges " &
               "From Leases L " &
               "INNER Join Accounts A ON L.CustomerID = A.AccountID " &
               "INNER Join Entities E ON L.PropertyID = E.EntityID " &
               "INNER Join Properties P ON E.EntityID = P.PropertyID " &
               "INNER Join LeaseRenewals LR ON L.LeaseID = LR.ParentLeaseID " &
               "Left OUTER JOIN SubEntities S ON L.UnitID = S.SubEntityID " &
               "WHERE L.MoveOutDate Is NULL " &
               "And P.PropertyType <> 8 " &
               "And E.IsActive = 1 " &
               "GROUP BY L.LeaseID, E.EntityID, s.SubEntityID, A.AccountID, E.ShortName, s.Name, A.Name, L.MoveInDate " &
               "HAVING(LeaseEndDate <= '" & AsOfDate.ToString("yyyy-MM-dd") & "') " &
               "Or (LeaseEndDate Is NULL And (MTMRenewalDate Is NULL Or Length(MTMRenewalDate) <= 0 Or DATE(MTMRenewalDate) <= '" & AsOfDate.ToString("yyyy-MM-dd") & "')) " &
               "ORDER BY 1, 11, 12"

    LeaseList = MySQLHelper.GetDataTable(ConnectionString, SQLQuery)

    Return LeaseList

  End Function

  ''' <summary>
  ''' Adds a lease renewal record. Mirrors functionality in PFInterfaces
  ''' </summary>
  ''' <param name="RestURL">URL of RestAPI</param>
  ''' <param name="APIToken">RestAPI Token</param>
  ''' <param name="LeaseID">ID for lease being renewed</param>
  ''' <param name="UnitID">ID for Unit</param>
  ''' <param name="StartDate">Start Date of Lease</param>
  ''' <returns></returns>
  Public Function RenewLease(RestURL As String,
                                 APIToken As String,
                                 LeaseID As Integer,
                                 UnitID As Integer,
                                 StartDate As DateTime,
                               Optional LeaseTermID As Integer = 0,
                               Optional SignDate As DateTime = #12:00:00 AM#,
                               Optional EndDate As DateTime = #12:00:00 AM#) As PFDataResponse

    Dim RMAPIHelper As New RentManagerAPIHelper
    Dim Response As New PFDataResponse


    ' The new renewal is always sent with LeaseRenewalID -1 and takes its parent lease and unit
    ' from the arguments.
    Dim LeaseRenewl As New LeaseRenew With {.LeaseRenewalID = -1, .ParentLeaseID = LeaseID, .UnitID = UnitID, .StartDate = StartDate}

    Dim Endpoint As String
    Dim JSON As String
    Dim APIResponse As RMAPIResponse
    ' Each optional value is copied onto the renewal before serialization, so its value is part of
    ' the JSON body.
    If Not IsNothing(LeaseTermID) Then
      LeaseRenewl.LeaseTermID = LeaseTermID
    End If
    If Not IsNothing(SignDate) Then
      LeaseRenewl.SignDate = SignDate
    End If
    If Not IsNothing(EndDate) Then
      LeaseRenewl.EndDate = EndDate
    End If


    '******************************
    '*** Execute Lease Renewal ****************************************************************
    '*** This is done via a POST on the lease entity in the form of "Leases/{PrimaryKey}/LeaseRenew".
    '*******************************************************************************************
    Endpoint = "/Leases/" & LeaseID.ToString & "/LeaseRenew"

    ' Newtonsoft serializes the public properties of LeaseRenew; the result is posted to the
    ' lease-specific LeaseRenew endpoint.
    JSON = JsonConvert.SerializeObject(LeaseRenewl)

    APIResponse = RMAPIHelper.PostRentManagerData(RestURL, APIToken, Endpoint, JSON, Nothing)

    Response.ProcessRMAPIError(APIResponse, False)

    Return Response

  End Function
  ''' <summary>
  ''' Lists leases with tenant, property and unit names for selection lists, sorted by a combined
  ''' label.
  ''' </summary>
  Public Function GetLeases(RestURL As String,
                            APIToken As String,
                            Optional ActiveOnly As Boolean = True) As DataTable

    Dim RMAPIHelper As New RentManagerAPIHelper
    Dim Response As New PFDataResponse

    Dim Endpoint As String
    Dim APIResponse As RMAPIResponse

    Dim ResultsDataTable As New DataTable


    ' The fields list limits the JSON to the columns copied below; when ActiveOnly is False no
    ' filter is added and all leases are requested.
    Endpoint = "/Leases?embeds=Property,Tenant,Unit" &
      If(ActiveOnly, "&filters=MoveOutDate,gen," & Date.Today.ToString("yyyy/M/d"), String.Empty) &
      "&fields=TenantID,PropertyID,UnitID,Tenant.FirstName,Tenant.LastName,Property.ShortName,Unit.Name,LeaseID"
    APIResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, Endpoint)
    Response.ProcessRMAPIError(APIResponse, False)

    ResultsDataTable.Columns.Add("TenantID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("FirstName", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("LastName", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("FullName", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("PropertyID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("UnitID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("ShortName", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("Name", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("FullLease", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("LeaseID", Type.GetType("System.Int32"))
    '****************************************************
    '* Dataset parsing done only if rows are returned ***
    '****************************************************
    If Response.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then

      Dim JSONList As JArray = JArray.Parse(APIResponse.ReturnData)

      ' Each array element is cast to JObject, so the response must be an array of objects.
      For Each JSONToken As JObject In JSONList
        Dim NewRow As DataRow = ResultsDataTable.NewRow

        NewRow("PropertyID") = JSONToken("PropertyID")
        NewRow("UnitID") = JSONToken("UnitID")
        NewRow("TenantID") = JSONToken("TenantID")
        NewRow("LeaseID") = JSONToken("LeaseID")

        Dim JSONProperty As JObject = CType(JSONToken("Property"), JObject)
        NewRow("ShortName") = JSONProperty("ShortName")

        Dim JSONUnit As JObject = CType(JSONToken("Unit"), JObject)
        NewRow("Name") = JSONUnit("Name")

        Dim JSONTenant As JObject = CType(JSONToken("Tenant"), JObject)
        NewRow("FirstName") = JSONTenant("FirstName")
        NewRow("LastName") = JSONTenant("LastName")
        NewRow("FullName") = FullNameFormatter.Default(JSONTenant("FirstName").ToString, JSONTenant("LastName").ToString)

        ' Label made of ShortName, a space, unit Name, then the formatted tenant name in
        ' parentheses; FullNameFormatter.Default is called again here, not read from the FullName
        ' column.
        NewRow("FullLease") = JSONProperty("ShortName").ToString() & " " &
                              JSONUnit("Name").ToString() & " (" &
                              FullNameFormatter.Default(JSONTenant("FirstName").ToString, JSONTenant("LastName").ToString) & ")"

        ResultsDataTable.Rows.Add(NewRow)
      Next
    End If


    ' Sorting through a DataView and ToTable produces a new, reordered table; the original is
    ' replaced, so an empty result still comes back with all columns.
    Dim dv As New DataView(ResultsDataTable)
    dv.Sort = "FullLease"
    ResultsDataTable = dv.ToTable()

    Return ResultsDataTable

  End Function

  ''' <summary>
  ''' Lists the leases of one unit, labelled by tenant and move-out date, newest move-out first.
  ''' </summary>
  Public Function GetLeasesForUnit(RestURL As String,
                                     APIToken As String,
                                     UnitID As Integer,
                                     Optional ActiveOnly As Boolean = True) As DataTable

    Dim RMAPIHelper As New RentManagerAPIHelper
    Dim Response As New PFDataResponse

    Dim Endpoint As String
    Dim APIResponse As RMAPIResponse

    Dim ResultsDataTable As New DataTable


    ' When ActiveOnly is True the second filter is joined to the UnitID filter with ";" inside the
    ' same filters parameter.
    Endpoint = "/Leases?embeds=Property,Tenant,Unit&filters=UnitID,eq," & UnitID.ToString() &
    If(ActiveOnly, ";MoveOutDate,gen," & Date.Today.ToString("yyyy/M/d"), String.Empty) &
    "&fields=LeaseID,MoveOutDate,PropertyID,TenantID,UnitID,Tenant.FirstName,Tenant.LastName,Property.ShortName,Unit.Name"


    APIResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, Endpoint)
    Response.ProcessRMAPIError(APIResponse, False)

    ResultsDataTable.Columns.Add("TenantID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("FirstName", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("LastName", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("FullLease", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("PropertyID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("UnitID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("ShortName", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("Name", Type.GetType("System.String"))
    ResultsDataTable.Columns.Add("LeaseID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("MoveOutDate", Type.GetType("System.DateTime"))
    '****************************************************
    '* Dataset parsing done only if rows are returned ***
    '****************************************************
    If Response.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then

      Dim JSONList As JArray = JArray.Parse(APIResponse.ReturnData)

      For Each JSONToken As JObject In JSONList
        Dim NewRow As DataRow = ResultsDataTable.NewRow

        NewRow("PropertyID") = JSONToken("PropertyID")
        NewRow("UnitID") = JSONToken("UnitID")
        NewRow("TenantID") = JSONToken("TenantID")
        NewRow("LeaseID") = JSONToken("LeaseID")

        Dim JSONProperty As JObject = CType(JSONToken("Property"), JObject)
        NewRow("ShortName") = JSONProperty("ShortName")

        Dim JSONUnit As JObject = CType(JSONToken("Unit"), JObject)
        NewRow("Name") = JSONUnit("Name")

        Dim JSONTenant As JObject = CType(JSONToken("Tenant"), JObject)
        NewRow("FirstName") = JSONTenant("FirstName")
        NewRow("LastName") = JSONTenant("LastName")

        Dim FormattedMoveOut As String
        ' A JSON null MoveOutDate turns into an empty string, so such leases get "<N/A>" in the
        ' label and leave the MoveOutDate column as DBNull.
        If JSONToken("MoveOutDate").ToString.Length > 0 Then
          ' The label uses yyyy-MM-dd regardless of culture, while the column keeps the raw value
          ' from the token.
          FormattedMoveOut = Convert.ToDateTime(JSONToken("MoveOutDate")).ToString("yyyy-MM-dd")
          NewRow("MoveOutDate") = JSONToken("MoveOutDate")
        Else
          FormattedMoveOut = "<N/A>"
        End If

        ' Label is the formatted tenant name, " - ", and the move-out text, e.g. a lease with no
        ' move-out date ends in " - <N/A>".
        NewRow("FullLease") = FullNameFormatter.Default(JSONTenant("FirstName").ToString, JSONTenant("LastName").ToString) & " - " & FormattedMoveOut
        ResultsDataTable.Rows.Add(NewRow)
      Next
    End If

    Dim dv As New DataView(ResultsDataTable)
    ' The table is reordered by MoveOutDate, latest first, and replaced by the sorted copy.
    dv.Sort = "MoveOutDate DESC "
    ResultsDataTable = dv.ToTable()

    Return ResultsDataTable

  End Function

  ''' <summary>
  ''' Posts the whole current instance as JSON; FieldsToSave is passed as the fields query parameter
  ''' and is sent as given, without checks.
  ''' </summary>
  Public Function EditLease(RestURL As String,
                            APIToken As String,
                            FieldsToSave As String) As PFDataResponse

    Dim PFResponse As New PFDataResponse

    Dim JSON As String
    Dim Endpoint As String
    Dim RMAPIHelper As New RentManagerAPIHelper
    Dim APIResponse As RMAPIResponse

    ' Every public property, LeaseRenewals included, goes into the body, so the caller must set
    ' LeaseID and the values to save first.
    JSON = JsonConvert.SerializeObject(Me)

    Endpoint = "/Leases?fields=" & FieldsToSave
    APIResponse = RMAPIHelper.PostRentManagerData(RestURL, APIToken, Endpoint, JSON, Nothing)
    PFResponse.ProcessRMAPIError(APIResponse, False)

    Return PFResponse

  End Function

  ''' <summary>
  ''' Typed model for the search response; its property names match the Fields and Embeds of
  ''' GetLeasesForTenants, so both must change together.
  ''' </summary>
  Private Class LeaseForGetLeasesForTenants

    Public Property PropertyID As Integer
    Public Property UnitID As Integer

    Public Property LeaseID As Integer
    Public Property TenantID As Integer

    ''' <summary>
    ''' Nullable so leases without a start or end date deserialize as Nothing instead of failing or
    ''' taking Date.MinValue.
    ''' </summary>
    Public Property StartDate As Nullable(Of Date)
    Public Property EndDate As Nullable(Of Date)

    Public Property Unit As UnitModel

    Friend Class UnitModel
      Public Property Name As String
      Public Property UnitType As UnitTypeModel
    End Class

    Friend Class UnitTypeModel
      Public Property UnitTypeID As Integer
      Public Property Name As String
      Public Property IsOtherRentableItem As Boolean
    End Class
  End Class

  ''' <summary>
  ''' Searches leases for a list of tenants through a POST search and returns the typed results,
  ''' also serialized into ReturnDataAsJSON.
  ''' </summary>
  Public Function GetLeasesForTenants(RestURL As String, APIToken As String, TenantIDs As List(Of Tenants), Optional ActiveOnly As Boolean = True) As PFDataResponse

    Dim RMAPIHelper As New RentManagerAPIHelper
    Dim Endpoint As String

    Dim ResultsResponse As New PFDataResponse(Of LeaseForGetLeasesForTenants)
    Dim ResultsDataTable As New DataTable

    Dim FilterExpression As String = String.Empty

    ' A Nothing list skips the call entirely and returns the empty typed response.
    If TenantIDs IsNot Nothing Then

      ' Filter cases: tenants and ActiveOnly give "TenantID,in,(...);MoveOutDate,gen,<today>";
      ' tenants only give the TenantID part; an empty list with ActiveOnly False leaves the filter
      ' empty, so the search covers all leases.
      If TenantIDs.Count > 0 Or ActiveOnly Then
        FilterExpression = String.Empty

        If TenantIDs.Count > 0 Then
          ' The tenant IDs are joined into the in-list by Tenants.ConvertTenantListToString.
          FilterExpression &= "TenantID,in,(" & Tenants.ConvertTenantListToString(TenantIDs) & ")"
          If ActiveOnly = True Then
            FilterExpression &= ";"
          End If
        End If

        If ActiveOnly Then
          ' Unlike the GET methods, this filter writes today as yyyy-MM-dd, since it travels in
          ' the POST body rather than the query string.
          FilterExpression &= "MoveOutDate,gen," & Date.Today.ToString("yyyy-MM-dd")
        End If
      End If

      Endpoint = "/Leases/Search"
      ' The search options travel in the request body, so a long tenant list does not have to fit
      ' in the URL.
      Dim Body As New RentManagerAPIHelper.GetOptionsModel
      ' LeaseRenewals is embedded, and StartDate and EndDate are requested, alongside the unit
      ' type fields under Unit.
      Body.Embeds = "LeaseRenewals,Unit.UnitType"
      Body.FilterExpression = FilterExpression
      Body.Fields = "PropertyID,UnitID,LeaseID,TenantID,Unit.Name,StartDate,EndDate,Unit.UnitType.UnitTypeID,Unit.UnitType.Name,Unit.UnitType.IsOtherRentableItem"

      ResultsResponse = RMAPIHelper.PostRentManagerData(Of LeaseForGetLeasesForTenants)(RestURL, APIToken, Endpoint, Body)

      ' A null ValueList, as on a failed call, becomes an empty JSON string so callers can test
      ' ReturnDataAsJSON without a null check.
      If ResultsResponse.ValueList IsNot Nothing Then
        ResultsResponse.ReturnDataAsJSON = JsonConvert.SerializeObject(ResultsResponse.ValueList)
      Else
        ResultsResponse.ReturnDataAsJSON = String.Empty
      End If

    End If

    Return ResultsResponse

  End Function

  ''' <summary>
  ''' Add a lease to Rent Manager
  ''' </summary>
  ''' <returns></returns>
  Public Function AddLease(RestURL As String, APIToken As String) As PFDataResponse

    Dim RMAPIHelper As New RentManagerAPIHelper
    Dim Response As New PFDataResponse

    Dim Endpoint As String
    Dim JSON As String
    Dim APIResponse As RMAPIResponse

    '******************************
    '*** Execute Lease Add ****************************************************************
    '*** This is done via a POST on the lease entity in the form of "Leases".
    '*******************************************************************************************
    Endpoint = "/Leases/?embeds=LeaseRenewals,LeaseRenewals.UserDefinedValues"
    ' The current instance, LeaseRenewals included, is the body; the embeds ask for the created
    ' renewals and their user-defined values to come back in the response.
    JSON = JsonConvert.SerializeObject(Me)

    APIResponse = RMAPIHelper.PostRentManagerData(RestURL, APIToken, Endpoint, JSON, Nothing)

    Response.ProcessRMAPIError(APIResponse, False)

    Return Response

  End Function

  ''' <summary>
  ''' Narrower body holding only a unit, a move-in date and renewals; serializing it sends just
  ''' these three properties instead of a full Leases object.
  ''' </summary>
  Public Class MoveInLeaseModel
    Public Property UnitID As Integer
    Public Property MoveInDate As Date
    Public Property LeaseRenewals As New List(Of LeaseRenew)
  End Class

  ''' <summary>
  ''' Reads the single lease linked to a make-ready post into a one-row table with a fixed set of
  ''' date columns.
  ''' </summary>
  Public Function GetLeaseForMakeReady(RestURL As String, APIToken As String, MakeReadyPostID As Integer) As DataTable

    Dim RMAPIHelper As New RentManagerAPIHelper
    Dim Response As New PFDataResponse

    Dim Endpoint As String
    Dim APIResponse As RMAPIResponse

    Dim ResultsDataTable As New DataTable

    Endpoint = "/MakeReadyPosts/" & MakeReadyPostID.ToString() & "/Lease?fields=ArrivalDate,DepartureDate,EndDate,ExpectedMoveOutDate,LeaseID,MoveInDate,MoveOutDate,NoticeDate,PropertyID,StartDate,TenantID,UnitID"

    APIResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, Endpoint)
    Response.ProcessRMAPIError(APIResponse, False)

    ResultsDataTable.Columns.Add("LeaseID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("TenantID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("UnitID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("PropertyID", Type.GetType("System.Int32"))
    ResultsDataTable.Columns.Add("MoveInDate", Type.GetType("System.DateTime"))
    ResultsDataTable.Columns.Add("MoveOutDate", Type.GetType("System.DateTime"))
    ResultsDataTable.Columns.Add("ExpectedMoveOutDate", Type.GetType("System.DateTime"))
    ResultsDataTable.Columns.Add("NoticeDate", Type.GetType("System.DateTime"))
    ResultsDataTable.Columns.Add("ArrivalDate", Type.GetType("System.DateTime"))
    ResultsDataTable.Columns.Add("DepartureDate", Type.GetType("System.DateTime"))
    ResultsDataTable.Columns.Add("StartDate", Type.GetType("System.DateTime"))
    ResultsDataTable.Columns.Add("EndDate", Type.GetType("System.DateTime"))


    '****************************************************
    '* Dataset parsing done only if rows are returned ***
    '****************************************************
    If Response.ReturnCode = 0 And Not String.IsNullOrEmpty(APIResponse.ReturnData) Then

      ' This endpoint returns one object, not an array, so at most one row is added.
      Dim JSONToken As JObject = JObject.Parse(APIResponse.ReturnData)

      Dim NewRow As DataRow = ResultsDataTable.NewRow

      NewRow("LeaseID") = JSONToken("LeaseID")
      NewRow("TenantID") = JSONToken("TenantID")
      NewRow("UnitID") = JSONToken("UnitID")
      NewRow("PropertyID") = JSONToken("PropertyID")

      ' Dates that are JSON null are skipped, so their columns stay DBNull instead of failing the
      ' DateTime conversion.
      If JSONToken("MoveInDate").Type <> JTokenType.Null Then
        NewRow("MoveInDate") = JSONToken("MoveInDate")
      End If
      If JSONToken("MoveOutDate").Type <> JTokenType.Null Then
        NewRow("MoveOutDate") = JSONToken("MoveOutDate")
      End If
      If JSONToken("ExpectedMoveOutDate").Type <> JTokenType.Null Then
        NewRow("ExpectedMoveOutDate") = JSONToken("ExpectedMoveOutDate")
      End If
      If JSONToken("NoticeDate").Type <> JTokenType.Null Then
        NewRow("NoticeDate") = JSONToken("NoticeDate")
      End If
      If JSONToken("ArrivalDate").Type <> JTokenType.Null Then
        NewRow("ArrivalDate") = JSONToken("ArrivalDate")
      End If
      If JSONToken("DepartureDate").Type <> JTokenType.Null Then
        NewRow("DepartureDate") = JSONToken("DepartureDate")
      End If
      If JSONToken("EndDate").Type <> JTokenType.Null Then
        NewRow("EndDate") = JSONToken("EndDate")
      End If
      ResultsDataTable.Rows.Add(NewRow)
    End If

    ' On an error or empty response the table comes back with all its columns and no rows.
    Return ResultsDataTable

  End Function

#End Region

End Class
