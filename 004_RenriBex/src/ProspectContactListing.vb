''' <summary>
''' Turns Rent Manager prospects and their contacts into mailing-list rows, filtered by property,
''' prospect status and, optionally, contact type. GetRecipientsForProperties runs a
''' /Prospects/Search that embeds contacts, contact types and addresses, then stores the result list
''' as JSON in the response. The inherited flow then hands each prospect object to
''' PushRecipientsToDataTable, which filters its contacts and emits rows through CreateRow. With the
''' Merge option a prospect gives one row; otherwise it gives one row per matching contact. The
''' columns AddCustomColumns adds must match the values CreateRow writes.
''' </summary>
Public Class ProspectContactListing
	Inherits RenriBex.RentManagerProspectListing


	''' <summary>
	''' The contact type ID to filter contacts by.
	''' -1 means no filtering (return all contacts)
	''' Any other value filters contacts to only include those with matching contact type ID
	''' </summary>
	Private ReadOnly _contactTypeID As Integer

	''' <summary>
	''' The contact type is kept here for filtering, while the address type, contact-address switch
	''' and envelope option go to the base class.
	''' </summary>
	Public Sub New(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties), ProspectStatusList As List(Of ProspectStatuses), AddressTypeID As Integer, ContactTypeID As Integer, UseContactAddress As Boolean, ContactEnvelopOption As ContactEnvelopOption)
		MyBase.New(RestURL, APIToken, PropertyIDs, ProspectStatusList, AddressTypeID, UseContactAddress, ContactEnvelopOption)
		_contactTypeID = ContactTypeID
	End Sub


	''' <summary>
	''' Builds rows for one prospect; a prospect with no matching contacts adds no row in either
	''' mode, because the Merge branch needs at least one contact and the loop then runs over an
	''' empty list.
	''' </summary>
	Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable, ByVal joRecipient As Newtonsoft.Json.Linq.JObject)

		' Filter contacts based on contact type strategy
		Dim joContactList As List(Of Newtonsoft.Json.Linq.JToken)
		If _contactTypeID = -1 Then
			' If a ContactTypeID of -1 was passed, we return all contacts
			joContactList = joRecipient("Contacts").ToList
		Else
			' Otherwise, we filter to the specific contact type
			' Strategy pattern with fallback to simple filtering
			Dim contactTypeAddon = ContactTypeAddonFactory.GetContactTypeAddon(_contactTypeID)
			' When the factory supplies an add-on, a contact is kept only if the add-on's key is
			' present on it and its value is true.
			If contactTypeAddon IsNot Nothing Then
				' Use add-on filtering
				joContactList = joRecipient("Contacts").Where(Function(x) As Boolean
																  Return x(contactTypeAddon.RentManagerKey) IsNot Nothing AndAlso
																		x.Value(Of Boolean)(contactTypeAddon.RentManagerKey)
															  End Function).ToList
			Else
				' Fallback to simple filtering for backward compatibility
				joContactList = joRecipient("Contacts").Where(Function(x) CType(x("ContactTypeID"), String) = _contactTypeID.ToString).ToList
			End If
		End If

		' A merged row stands for all matching contacts, so it gets a prospect-level address and
		' combined names and flags.
		If ContactEnvelopOption = ContactEnvelopOption.Merge AndAlso joContactList.Count > 0 Then
			' ONE ROW PER PROSPECT
			Dim joAddress As Newtonsoft.Json.Linq.JToken = GetAddressByAddressType(Nothing, joRecipient)
			Dim RecipientFirstName As String = String.Empty
			Dim RecipientLastName As String = String.Empty
			Dim contactType As String = String.Empty
			Dim contactProspectFirstName As String = String.Empty
			Dim contactProspectLastName As String = String.Empty
			Dim contactIsOnStatement As Boolean = False
			Dim contactIsPrimary As Boolean = False
			Dim contactIsActive As Boolean = False


			' Extract contact data based on count
			If joContactList.Count = 1 Then
				' Single contact - use the first contact's data
				Dim singleContact As Newtonsoft.Json.Linq.JToken = joContactList.FirstOrDefault()
				' With one contact, its own names, type name and flags are used, and an absent
				' flag counts as false.
				If singleContact IsNot Nothing Then
					RecipientFirstName = CType(singleContact("FirstName"), String)
					RecipientLastName = CType(singleContact("LastName"), String)
					contactType = CType(singleContact("ContactType")("Name"), String)
					contactType = CType(singleContact("ContactType")("Name"), String)
					contactIsOnStatement = CBool(If(singleContact("IsShowOnBill"), False))
					contactIsPrimary = CBool(If(singleContact("IsPrimary"), False))
					contactIsActive = CBool(If(singleContact("IsActive"), False))
				End If
			Else
				' Multiple contacts - use shared utilities for name merging and type lookup
				Dim merged = ContactEnvelopeNameHelper.MergeContactNames(joContactList)
				' The merged first and last names come back as a tuple from the helper.
				RecipientFirstName = merged.Item1
				RecipientLastName = merged.Item2
				contactType = ContactEnvelopeNameHelper.GetContactTypeName(_contactTypeID, joContactList)

				' Use existing logic for boolean flags
				contactIsOnStatement = joContactList.Any(Function(c) CBool(If(c("IsShowOnBill"), False)))
				contactIsPrimary = joContactList.Any(Function(c) CBool(If(c("IsPrimary"), False)))
				contactIsActive = joContactList.Any(Function(c) CBool(If(c("IsActive"), False)))
			End If

			' The prospect's own name is kept apart from the contact names and goes into the
			' ContactProspect column.
			contactProspectFirstName = CType(joRecipient("FirstName"), String)
			contactProspectLastName = CType(joRecipient("LastName"), String)

			' A merged row has no single contact, so ContactID is -1, and ContactTypeID is the
			' filter value, which is itself -1 when all contacts were taken.
			CreateRow(dt, joRecipient, RecipientFirstName, RecipientLastName, joAddress, -1, _contactTypeID, contactType, contactProspectFirstName, contactProspectLastName, contactIsOnStatement, contactIsPrimary, contactIsActive)

		Else
			' ONE ROW PER CONTACT
			For Each joContact As Newtonsoft.Json.Linq.JObject In joContactList
				' Each contact is passed in here, so its address can be chosen per contact.
				Dim joAddress As Newtonsoft.Json.Linq.JToken = GetAddressByAddressType(joContact, joRecipient)
				' A contact without an embedded ContactType gets an empty type name, and missing
				' flags default to false.
				CreateRow(dt, joRecipient, joContact("FirstName"), joContact("LastName"), joAddress, joContact("ContactID"), joContact("ContactTypeID"), If(joContact("ContactType") IsNot Nothing, joContact("ContactType")("Name"), String.Empty), joRecipient("FirstName"), joRecipient("LastName"), CBool(If(joContact("IsShowOnBill"), False)), CBool(If(joContact("IsPrimary"), False)), CBool(If(joContact("IsActive"), False)))
			Next
		End If
	End Sub

	''' <summary>
	''' Writes one row: FirstName, LastName and Prospect hold the recipient (contact) names, while
	''' ContactProspect holds the owning prospect's name. PopulateCommonRecipientColumns fills the
	''' shared and property columns from the prospect and the chosen address.
	''' </summary>
	Private Sub CreateRow(ByRef dt As DataTable, ByVal joRecipient As Newtonsoft.Json.Linq.JObject, firstName As String, lastName As String, ByVal jtAddress As Newtonsoft.Json.Linq.JToken, contactID As Integer, contactTypeID As Integer, contactType As String, contactProspectFirstName As String, contactProspectLastName As String, contactIsOnStatement As Boolean, contactIsPrimary As Boolean, contactIsActive As Boolean)
		Dim drNew As DataRow = dt.NewRow

		' Populate custom columns
		drNew("FirstName") = firstName
		drNew("LastName") = lastName
		drNew("Prospect") = FullNameFormatter.[Default](firstName, lastName)

		' Populate common recipient columns (including property columns)
		PopulateCommonRecipientColumns(drNew, joRecipient, jtAddress)

		' Populate contact-specific columns
		drNew("ContactID") = contactID
		drNew("ContactTypeID") = contactTypeID
		drNew("ContactType") = contactType
		drNew("ContactProspect") = FullNameFormatter.[Default](contactProspectFirstName, contactProspectLastName)
		drNew("ContactIsOnStatement") = contactIsOnStatement
		drNew("ContactIsPrimary") = contactIsPrimary
		drNew("ContactIsActive") = contactIsActive
		dt.Rows.Add(drNew)

	End Sub

	''' <summary>
	''' These column types must fit CreateRow's values: integers for the IDs, strings for the names
	''' and booleans for the flags.
	''' </summary>
	Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
		' add contact columns
		dt.Columns.Add("ContactID", Type.GetType("System.Int32"))
		dt.Columns.Add("ContactTypeID", Type.GetType("System.Int32"))
		dt.Columns.Add("ContactType", Type.GetType("System.String"))
		dt.Columns.Add("ContactProspect", Type.GetType("System.String"))
		dt.Columns.Add("ContactIsOnStatement", Type.GetType("System.Boolean"))
		dt.Columns.Add("ContactIsPrimary", Type.GetType("System.Boolean"))
		dt.Columns.Add("ContactIsActive", Type.GetType("System.Boolean"))
	End Sub

	Protected Overrides Function GetRecipientsForProperties() As PFDataResponse
		Return GetProspectsForPropertiesAndStatuses()
	End Function

	''' <summary>
	''' Builds a semicolon-joined filter. For example, with both lists set it is
	''' "PropertyID,in,(…);ProspectStatus,in,(…)", and with both empty it is an empty string, so no
	''' filter expression is sent.
	''' </summary>
	Public Overloads Function GetProspectsForPropertiesAndStatuses() As PFDataResponse
		Dim myRestAPIHelper As New RentManagerAPIHelper
		Dim Controller As String

		' Setup return variable
		Dim returnVal As New PFDataResponse(Of ProspectContactInfo)
		Dim paramAnd As String = String.Empty
		Dim paramOr As String = String.Empty

		Dim filterExpression As String = String.Empty
		If PropertyIDs.Count > 0 Then
			filterExpression &= "PropertyID,in,(" & Properties.ConvertPropertyListToString(PropertyIDs) & ");"
		End If
		If ProspectStatusList.Count <> 0 Then
			filterExpression &= "ProspectStatus,in,(" & ProspectStatuses.ConvertProspectStatusListToString(ProspectStatusList) & ");"
		End If
		' Each clause ends with a separator, so the last one is trimmed off.
		filterExpression = filterExpression.TrimEnd(";"c)

		' With UseContactAddress the address embed and fields point at the contacts' addresses,
		' such as "Contacts.Addresses.Street", rather than the prospect's.
		Dim addressPrefix As String = If(UseContactAddress, "Contacts.", String.Empty)

		' Build the get option/criteria
		Dim getOptions As New RentManagerAPIHelper.GetOptionsModel

		' Contacts.ContactType is embedded so each contact's type Name is returned for the
		' ContactType column.
		getOptions.Embeds = "Contacts,Color," & addressPrefix & "Addresses,Contacts.ContactType"
		getOptions.Fields = "ProspectID,PropertyID,LastName,FirstName,Name,ProspectStatus,Color(ColorID,Name)," & addressPrefix & "Addresses.AddressTypeID," & addressPrefix & "Addresses.Street," & addressPrefix & "Addresses.City," & addressPrefix & "Addresses.State," & addressPrefix & "Addresses.PostalCode," & addressPrefix & "Addresses.IsPrimary,Contacts(ContactID,ContactTypeID,FirstName,LastName,Email,ParentID,IsShowOnBill,IsActive,IsPrimary),Contacts.ContactType.Name"
		getOptions.FilterExpression = filterExpression
		Controller = "/Prospects/Search"

		returnVal = myRestAPIHelper.PostRentManagerData(Of ProspectContactInfo)(RestURL, APIToken, Controller, getOptions)

		' When no result list is returned, the JSON is left empty.
		If returnVal.ValueList IsNot Nothing Then
			returnVal.ReturnDataAsJSON = Newtonsoft.Json.JsonConvert.SerializeObject(returnVal.ValueList)
		Else
			returnVal.ReturnDataAsJSON = String.Empty
		End If
		Return returnVal

	End Function

	''' <summary>
	''' Shape of the search result: the base prospect fields plus the embedded contacts, matching
	''' the requested Fields list.
	''' </summary>
	Private Class ProspectContactInfo
		Inherits ProspectInfo

		Public Property Contacts As List(Of Contact)

		Friend Class Contact
			Public Property ContactID() As Integer
			Public Property FirstName() As String
			Public Property LastName() As String
			Public Property ContactType() As ContactType
			Public Property ContactTypeID() As Integer
			Public Property IsShowOnBill() As Boolean
			Public Property IsActive() As Boolean
			Public Property IsPrimary() As Boolean
			Public Property Email() As String
			Public Property ParentID() As Integer
			Public Property Addresses() As IList(Of RentManagerProspectListing.Address)

		End Class
		Friend Class ContactType
			Public Property Name() As String


		End Class


	End Class


End Class
