' Turns Rent Manager tenant search results into contact rows of a DataTable, so each selected
' tenant contact becomes a recipient. GetTenantContactsForProperties posts one /Tenants/Search
' request with contacts, contact types and addresses embedded and returns the result as JSON.
' PushRecipientsToDataTable then takes one tenant object at a time and keeps the contacts that
' match the configured contact type. It writes either one merged row per tenant or one row per
' contact through CreateRow. AddCustomColumns must have added the contact columns that CreateRow
' fills.
Imports System.Collections.Generic
Imports System.Data
Imports System.Security.Permissions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RenriBex.ContactEnvelopeNameHelper

Public Class TenantContactListing
	Inherits RentManagerRecipientListing

	''' <summary>
	''' Contact type chosen at construction; -1 keeps every contact. Other values select contacts
	''' through an addon flag or by matching ContactTypeID.
	''' </summary>
	Private ReadOnly _contactTypeID As Integer

	''' <summary>
	''' Every argument except ContactTypeID goes to the base listing; only the contact type filter
	''' is stored here.
	''' </summary>
	Public Sub New(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties), BalanceThreshold As Decimal, AddressTypeID As Integer, ContactTypeID As Integer, UseContactAddress As Boolean, ContactEnvelopOption As ContactEnvelopOption)
		MyBase.New(RestURL, APIToken, PropertyIDs, BalanceThreshold, AddressTypeID, UseContactAddress, ContactEnvelopOption)
		_contactTypeID = ContactTypeID
	End Sub

	''' <summary>
	''' Picks the tenant's contacts, then adds rows to dt according to ContactEnvelopOption; a
	''' tenant with no matching contacts adds no row.
	''' </summary>
	Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable, ByVal joRecipient As JObject, ByVal dcRentBalance As Decimal)
		Dim tenantContacts As List(Of JToken)
		If _contactTypeID = -1 Then
			tenantContacts = joRecipient.Item("Contacts").ToList()
		Else
			' A contact type with an addon is chosen by a Boolean field on the contact, named by
			' RentManagerKey, rather than by ContactTypeID.
			Dim contactTypeAddon = ContactTypeAddonFactory.GetContactTypeAddon(_contactTypeID)
			If contactTypeAddon IsNot Nothing Then
				' A contact is kept only if that field is present and true; a missing field counts
				' as not matching.
				tenantContacts = joRecipient.Item("Contacts").Where(Function(x) x(contactTypeAddon.RentManagerKey) IsNot Nothing AndAlso x(contactTypeAddon.RentManagerKey).Value(Of Boolean)()).ToList()
			Else
				' Compares as strings, so a ContactTypeID token of 5 matches a _contactTypeID of
				' 5.
				tenantContacts = joRecipient.Item("Contacts").Where(Function(x) CStr(x("ContactTypeID")) = _contactTypeID.ToString()).ToList()
			End If
		End If

		' Merged mode writes a single row per tenant, sent to the tenant's own address (contact
		' argument Nothing), not to a contact's address.
		If ContactEnvelopOption = ContactEnvelopOption.MergePerTenant AndAlso tenantContacts.Count <> 0 Then
			Dim tenantAddress = GetAddressByAddressType(Nothing, joRecipient)
			Dim firstName As String = String.Empty
			Dim lastName As String = String.Empty
			Dim contactTypeName As String = String.Empty
			Dim tenantContactFirstName As String = String.Empty
			Dim tenantContactLastName As String = String.Empty
			Dim isShowOnBill As Boolean = False
			Dim isPrimary As Boolean = False
			Dim isActive As Boolean = False


			If tenantContacts.Count = 1 Then 'just keep the old-style for single contacts
				Dim contact = tenantContacts.FirstOrDefault()
				If contact IsNot Nothing Then
					firstName = contact("FirstName")
					lastName = contact("LastName")
					contactTypeName = contact("ContactType")("Name")
					' If(...) turns a missing flag token into False; a present token is converted
					' to Boolean.
					isShowOnBill = If(contact("IsShowOnBill"), False)
					isPrimary = If(contact("IsPrimary"), False)
					isActive = If(contact("IsActive"), False)
				End If
			Else 'use new merged format for multiple contacts
				' Several contacts share one row: names come from MergeContactNames, and the type
				' name comes from GetContactTypeName for the configured type.
				Dim mergedNames = MergeContactNames(tenantContacts)
				firstName = mergedNames.Item1
				lastName = mergedNames.Item2
				contactTypeName = GetContactTypeName(_contactTypeID, tenantContacts)
				' A merged flag is true when at least one contact has it; for example, two
				' contacts with IsPrimary false and true give true.
				isShowOnBill = tenantContacts.Any(Function(c) If(c("IsShowOnBill"), False))
				isPrimary = tenantContacts.Any(Function(c) If(c("IsPrimary"), False))
				isActive = tenantContacts.Any(Function(c) If(c("IsActive"), False))
			End If

			' ContactTenant always holds the tenant's own name, while FirstName/LastName hold the
			' contact name(s).
			tenantContactFirstName = joRecipient("FirstName")
			tenantContactLastName = joRecipient("LastName")

			' ContactID is -1 because the row stands for more than one contact, or for the single
			' contact in merged mode.
			CreateRow(dt, joRecipient, dcRentBalance, firstName, lastName, tenantAddress, -1, _contactTypeID, contactTypeName, tenantContactFirstName, tenantContactLastName, isShowOnBill, isPrimary, isActive)
		Else
			' Separate mode: one row per matching contact, each addressed through
			' GetAddressByAddressType with that contact.
			For Each c As JObject In tenantContacts
				Dim contactAddress = GetAddressByAddressType(c, joRecipient)
				Dim contactTenantFirstName = joRecipient("FirstName")
				Dim contactTenantLastName = joRecipient("LastName")
				Dim contactIsSOB = If(c("IsShowOnBill"), False)
				Dim isPrimary = If(c("IsPrimary"), False)
				Dim isActive = If(c("IsActive"), False)

				' The contact type name falls back to an empty string when the contact has no
				' embedded ContactType.
				CreateRow(dt, joRecipient, dcRentBalance, c("FirstName"), c("LastName"), contactAddress, c("ContactID"), c("ContactTypeID"), If(c("ContactType") IsNot Nothing, c("ContactType")("Name"), String.Empty), contactTenantFirstName, contactTenantLastName, contactIsSOB, isPrimary, isActive)
			Next
		End If
	End Sub

	''' <summary>
	''' Builds one row: contact name columns, the base class's shared recipient columns, then the
	''' contact columns that AddCustomColumns defines.
	''' </summary>
	Private Sub CreateRow(ByRef dt As DataTable, ByVal joRecipient As JObject, ByVal dcRentBalance As Decimal, firstName As String, lastName As String, jtAddress As JToken, contactID as Integer, contactTypeID As Integer, contactType As String, contactTenantFirstName As String, contactTenantLastName As String, contactIsOnStatement As Boolean, contactIsPrimary As Boolean, contactIsActive As Boolean)
		Dim dr As DataRow = Dt.NewRow()

		dr("FirstName") = firstName
		dr("LastName") = lastName
		' Resident is formatted from the contact's names, not the tenant's.
		dr("Resident") = FullNameFormatter.Default(firstName, lastName)
		PopulateCommonRecipientColumns(dr, joRecipient, dcRentBalance, jtAddress)

		dr("ContactID") = contactID
		dr("ContactTypeID") = contactTypeID
		dr("ContactType") = contactType
		dr("ContactTenant") = FullNameFormatter.Default(contactTenantFirstName, contactTenantLastName)
		dr("ContactIsOnStatement") = contactIsOnStatement
		dr("ContactIsPrimary") = contactIsPrimary
		dr("ContactIsActive") = contactIsActive

		' The row joins dt only after every column is set.
		dt.Rows.Add(dr)
	End Sub

	''' <summary>
	''' These names and types must match what CreateRow writes; writing to a column that was not
	''' added makes the DataRow indexer throw.
	''' </summary>
	Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
		dt.Columns.Add("ContactID", GetType(System.Int32))
		dt.Columns.Add("ContactTypeID", GetType(System.Int32))
		dt.Columns.Add("ContactType", GetType(System.String))
		dt.Columns.Add("ContactTenant", GetType(System.String))
		dt.Columns.Add("ContactIsOnStatement", GetType(System.Boolean))
		dt.Columns.Add("ContactIsPrimary", GetType(System.Boolean))
        dt.Columns.Add("ContactIsActive", GetType(System.Boolean))
    End Sub

    Protected Overrides Function GetRecipientsForProperties(IncludeTenantStatuses As IList(Of Tenants.TenantStatus)) As PFDataResponse
        Return GetTenantContactsForProperties(IncludeTenantStatuses)
    End Function

    ''' <summary>
    ''' Builds a semicolon-separated filter from properties, statuses and balance. For example, with
    ''' properties chosen, no statuses and a threshold of 250, the filter is
    ''' "PropertyID,in,(property list);Balance,ge,250" after trimming the trailing semicolon.
    ''' </summary>
    Public Function GetTenantContactsForProperties(IncludeTenantStatuses As IList(Of Tenants.TenantStatus)) As PFDataResponse
        Dim APIHelper As RentManagerAPIHelper = New RentManagerAPIHelper
		Dim oResponse As New PFDataResponse(Of TenantContactInfo)
		Dim filter As String = String.Empty

		' Add filter based on Tenant Statuses
		If PropertyIDs.Count > 0 Or IncludeTenantStatuses.Count > 0 Or BalanceThreshold > 0 Then
			Dim StatusCSV = TenantStatusesToCsv(IncludeTenantStatuses)

			If PropertyIDs.Count > 0 Then
				filter = "PropertyID,in,(" & Properties.ConvertPropertyListToString(PropertyIDs) & ");"
			End If

			If IncludeTenantStatuses.Count > 0 Then
				filter += "Status,in,(" & StatusCSV & ");"
			End If

			If BalanceThreshold > 0 Then
				filter += "Balance,ge," & BalanceThreshold.ToString() & ";"
			End If

			' Trim the trailing semicolon to prevent an empty filter
			filter = filter.TrimEnd(";"c)
		End If

		Dim requestUri As String = "/Tenants/Search"

		' Prepare the request body
		Dim emb As String = If(UseContactAddress, "Contacts.", String.Empty)
		Dim body = New RentManagerAPIHelper.GetOptionsModel With {
			.FilterExpression = filter,
			.Embeds = "Contacts,Balance,Color," & emb & "Addresses,Contacts.ContactType,",
			.Fields = "Balance,TenantID,PropertyID,LastName,FirstName,Name,StatementMethod,Status,Color(ColorID,Name)," & emb & "Addresses.AddressTypeID," & emb & "Addresses.Street," & emb & "Addresses.City," & emb & "Addresses.State," & emb & "Addresses.PostalCode," & emb & "Addresses.IsPrimary,Contacts(ContactID,ContactTypeID,FirstName,LastName,Email,ParentID,IsShowOnBill,IsActive,IsPrimary),Contacts.ContactType.Name",
			.PageNumber = -1,  ' Set to retrieve all data
			.PageSize = -1  ' Set to retrieve all data
		}

		Dim serializedBody = JsonConvert.SerializeObject(body)

		' Send the request and handle the response
		oResponse = APIHelper.PostRentManagerData(Of TenantContactInfo)(RestURL, APIToken, requestUri, body)
		If oResponse.ValueList IsNot Nothing Then
			' ReturnDataAsJSON carries the deserialized list back out as JSON text for later
			' processing.
			oResponse.ReturnDataAsJSON = JsonConvert.SerializeObject(oResponse.ValueList)
		Else
			oResponse.ReturnDataAsJSON = String.Empty ' Handle the case where ValueList is null
		End If
		' Return the response
		Return oResponse
	End Function


	''' <summary>
	''' Response model: TenantInfo plus the contact fields named in the request's Fields list.
	''' </summary>
	Private Class TenantContactInfo
		Inherits TenantInfo


		Public Sub New()

		End Sub


		Public Property Contacts As List(Of Contact)
		Friend Class Contact
			Public Property ContactID As Integer
			Public Property FirstName As String
			Public Property LastName As String
			Public Property ContactType As ContactType
			Public Property ContactTypeID As Integer
			Public Property IsShowOnBill As Boolean
			Public Property IsActive As Boolean
			Public Property IsPrimary As Boolean
			Public Property Email As String
			Public Property ParentID As Integer
			Public Property Addresses As IList(Of Address)
		End Class
		Friend Class ContactType
			Public Property Name As String
		End Class

	End Class
End Class
