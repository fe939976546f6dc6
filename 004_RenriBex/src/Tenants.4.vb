' Builds and sends tenant requests to a REST service. GetTenants turns a GetTenantsParameters
' object into three strings: a semicolon-separated filter expression, a field list and an embed
' list. It then posts them to the tenant search route through RentManagerAPIHelper. The other
' public methods hand their work to TenantContactListing and RentManagerAttachNotesToHistory.
Imports Alvinex.Core

Partial Public Class Tenants

  ''' <summary>
  ''' Each active filter adds a clause that ends in ";". For example, PropertyIDs {3, 7} alone
  ''' becomes "PropertyID,in,(3,7);", and the final trim turns that into "PropertyID,in,(3,7)".
  ''' </summary>
  Public Function GetTenants(RestURL As String, APIToken As String, Filter As Tenants.GetTenantsParameters) As PFDataResponse(Of Tenants)
    Dim PropertyIDsFilterClause As String = String.Empty
    ' A list that is Nothing or empty adds no clause, so tenants are not restricted by property.
    If Filter.PropertyIDs IsNot Nothing AndAlso Filter.PropertyIDs.Count > 0 Then
      PropertyIDsFilterClause = "PropertyID,in,(" & String.Join(",", Filter.PropertyIDs.Select(Function(x) x.ToString).ToArray) & ");"
    End If

    Dim TenantIDsFilterClause As String = String.Empty
    If Filter.TenantIDs IsNot Nothing AndAlso Filter.TenantIDs.Count > 0 Then
      TenantIDsFilterClause = "TenantID,in,(" & String.Join(",", Filter.TenantIDs.Select(Function(x) x.ToString).ToArray) & ");"
    End If

    Dim CreateDateFromClause As String = String.Empty
    ' Date.MinValue is the default and means no lower bound, so no clause is added.
    If Filter.FromCreateDate <> DateTime.MinValue Then
      CreateDateFromClause = "CreateDate,ge," & Filter.FromCreateDate.ToString("yyyy-MM-dd") & ";"
    End If
    Dim CreateDateToClause As String = String.Empty
    If Filter.ToCreateDate <> DateTime.MinValue Then
      ' One day is added and "lt" is used so that tenants created at any time on ToCreateDate
      ' still match.
      CreateDateToClause = "CreateDate,lt," & Filter.ToCreateDate.AddDays(1).ToString("yyyy-MM-dd") & ";"
    End If

    Dim StatusIDsClause As String = String.Empty
		' Unlike the ID lists, only Nothing is checked here, so an empty list still produces
		' "Status,in,()".
		If Filter.Statuses IsNot Nothing Then
			StatusIDsClause = "Status,in,(" & String.Join(",", Filter.Statuses.Select(Function(x) x).ToArray) & ");"
		End If

    ' Clauses are concatenated in a fixed order. With no active filters the expression is an empty
    ' string.
    Dim SearchFilterExpression As String = (CreateDateFromClause & CreateDateToClause & TenantIDsFilterClause & PropertyIDsFilterClause & StatusIDsClause).TrimEnd(";"c)

    ' The base fields are always requested. Each optional group of nested fields ends with a
    ' comma, which is trimmed afterwards.
    Dim SearchFields As String = "TenantID,TenantDisplayID,FirstName,LastName,Name,CreateDate,Status,PropertyID," &
                                    If(Filter.IncludeAddressInfo, "Addresses(AddressID,AddressTypeID,Address,Street,City,State,PostalCode,IsPrimary),", String.Empty) &
                                    If(Filter.IncludeCashPayUser, "CashPayUser(CashPayUserID,AccountNumber,AccountID,CreateDate,CreateUserID),", String.Empty) &
                                    If(Filter.IncludePropertyInfo, "Property(PropertyID,Name,ShortName),", String.Empty)
    SearchFields = SearchFields.TrimEnd(","c)
    ' Each embed matches one of the optional nested field groups above, and it depends on the same
    ' flag.
    Dim SearchEmbeds As String = If(Filter.IncludeAddressInfo, "Addresses,", String.Empty) &
                                    If(Filter.IncludeCashPayUser, "CashPayUser,", String.Empty) &
                                    If(Filter.IncludePropertyInfo, "Property,", String.Empty)
    SearchEmbeds = SearchEmbeds.TrimEnd(","c)

    Dim SearchRoute As String = "/Tenants/Search"

    ' Both the page number and the page size are set to -1.
    Dim SearchOptions As New RentManagerAPIHelper.GetOptionsModel With {
      .Embeds = SearchEmbeds,
      .FilterExpression = SearchFilterExpression,
      .Fields = SearchFields,
      .PageNumber = -1,
      .PageSize = -1
    }

    Dim RMAPIHelper As New RentManagerAPIHelper
    Return RMAPIHelper.PostRentManagerData(Of Tenants)(RestURL, APIToken, SearchRoute, SearchOptions)

  End Function

  ''' <summary>
  ''' Connection, threshold, address and contact settings go into the listing's constructor. The
  ''' as-of date, balance filter, UDF and status choices go into the recipient query.
  ''' </summary>
  Public Function GetTenantContactsForPropertiesAndBalance(RestURL As String, APIToken As String, BalanceThreshold As Decimal, AsOfDate As Date, PropertyIDs As List(Of Properties), BalanceFilter As BalanceFilterType, AddressTypeID As Integer, IncludeUDFs As IList(Of UdfListingHelper.UdfColMapKey), IncludeTenantStatuses As IList(Of TenantStatus), Optional ContactTypeID As Integer = -1, Optional UseContactAddress As Boolean = True, Optional ContactEnvelopOption As ContactEnvelopOption = ContactEnvelopOption.Separate) As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))
    Dim Contacts As New TenantContactListing(RestURL, APIToken, PropertyIDs, BalanceThreshold, AddressTypeID, ContactTypeID, UseContactAddress, ContactEnvelopOption)
    Return Contacts.GetRecipientsForPropertiesAndBalance(AsOfDate, BalanceFilter, IncludeUDFs, IncludeTenantStatuses)
  End Function

  Private Class UdfsForGetUserDefinedValues
    Public Property UserDefinedValueID As Integer
    Public Property UserDefinedFieldID As Integer
    Public Property ParentID As Integer
    Public Property Name As String
    Public Property Value As String
    Public Property DateValue As Date?
    Public Property NumericValue As Decimal?
  End Class

  Public Class TenantComm

    Public Property CommType As CommType
    Public Property Value As String

  End Class

  ''' <summary>
  ''' When ToCreateDate or FromCreateDate is left at its Date.MinValue default, that bound is not
  ''' applied.
  ''' </summary>
  Public Class GetTenantsParameters
    Public Property PropertyIDs As List(Of Integer)
    Public Property FromCreateDate As Date = Date.MinValue
    Public Property ToCreateDate As Date = Date.MinValue
    Public Property TenantIDs As List(Of Integer)
    Public Property TenantDisplayIDs As List(Of Integer)
    Public Property IncludeAddressInfo As Boolean
    Public Property IncludePropertyInfo As Boolean
    Public Property IncludeCashPayUser As Boolean
    Public Property Statuses As List(Of String)
  End Class

  ''' <summary>
  ''' The route's embeds query requests the history attachments and their files. The work and its
  ''' per-attachment results come from RentManagerAttachNotesToHistory.AddNotesToHistory.
  ''' </summary>
  Public Async Function AddTenantHistoryNotes(
  BlobService As BlobStorage.IBlobService,
  RestURL As String, APIToken As String,
  historyNoteAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
    Return Await New RentManagerAttachNotesToHistory(BlobService, RestURL, APIToken,
    "/Tenants/HistoryNotes?embeds=HistoryAttachments,HistoryAttachments.File", historyNoteAttachments).AddNotesToHistory()
  End Function

End Class
