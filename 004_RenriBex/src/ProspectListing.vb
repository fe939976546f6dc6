' Lists Rent Manager prospects for the chosen properties and statuses as one row per prospect,
' with no contact columns. The constructor fixes prospect addresses and separate envelopes for the
' base class. GetRecipientsForProperties posts a /Prospects/Search with address and color embeds
' and stores the results as JSON. PushRecipientsToDataTable then writes each prospect's names,
' address and common columns.
Imports Newtonsoft.Json

Public Class ProspectListing
	Inherits RenriBex.RentManagerProspectListing

	Public Sub New(ByVal RestURL As String, ByVal APIToken As String, ByVal PropertyIDs As List(Of Properties), ByVal ProspectStatusList As List(Of ProspectStatuses), AddressTypeID As Integer)
		' Contact addresses are turned off and the Separate option is passed, because this listing
		' never reads contacts.
		MyBase.New(RestURL, APIToken, PropertyIDs, ProspectStatusList, AddressTypeID, False, RenriBex.ContactEnvelopOption.Separate)
	End Sub


	Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable, ByVal joRecipient As Newtonsoft.Json.Linq.JObject)
		Dim drNew As DataRow = dt.NewRow
		' No contact is passed, so the address is taken from the prospect record.
		Dim joAddress As Newtonsoft.Json.Linq.JToken = GetAddressByAddressType(Nothing, joRecipient)

		' Populate custom columns
		drNew("FirstName") = joRecipient("FirstName")
		drNew("LastName") = joRecipient("LastName")
		' The Prospect column is the formatted full name built from the prospect's own first and
		' last names.
		drNew("Prospect") = FullNameFormatter.[Default](joRecipient("FirstName").ToString, joRecipient("LastName").ToString)

		' Populate common recipient columns (including property columns)
		PopulateCommonRecipientColumns(drNew, joRecipient, joAddress)

		dt.Rows.Add(drNew)
	End Sub

	''' <summary>
	''' No extra columns are added, so rows hold only the base class columns.
	''' </summary>
	Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
		' Rent Manager prospects have no custom columns at this time.

	End Sub

	Protected Overrides Function GetRecipientsForProperties() As PFDataResponse
		Return GetProspectsForPropertiesAndStatuses()
	End Function

	Public Overloads Function GetProspectsForPropertiesAndStatuses() As PFDataResponse
		Dim myRestAPIHelper As RentManagerAPIHelper = New RentManagerAPIHelper()
		Dim Controller As String

		' Setup return variable
		Dim returnVal As New PFDataResponse(Of RentManagerProspectListing.ProspectInfo)
		Dim returnErr As New PFDataResponse
		Dim filterPropertyIDs As String = String.Empty
		Dim filterProspectStatusList As String = String.Empty
		Dim filterExpression As String = String.Empty

		If PropertyIDs.Count > 0 Then
			filterPropertyIDs = "PropertyID,in,(" & Properties.ConvertPropertyListToString(PropertyIDs) & ");"
		End If
		If ProspectStatusList.Count <> 0 Then
			filterProspectStatusList = "ProspectStatus,in,(" & ProspectStatuses.ConvertProspectStatusListToString(ProspectStatusList) & ");"
		End If
		' Each clause ends with ";", and the trailing one is trimmed next, so an empty selection
		' on both lists leaves no filter.
		filterExpression = filterPropertyIDs & filterProspectStatusList

		filterExpression = filterExpression.TrimEnd(";"c)


		' Build the get option/criteria
		Dim getOptions As New RentManagerAPIHelper.GetOptionsModel
		' Only addresses and color are embedded, and the Fields list limits the response to the
		' names, IDs, color and address parts used for the rows.
		getOptions.Embeds = "Addresses,Color"
		getOptions.Fields = "FirstName,LastName,PropertyID,ProspectID,Color(ColorID,Name),Addresses(AddressTypeID,Street,City,State,PostalCode,IsPrimary)"
		getOptions.FilterExpression = filterExpression
		Controller = "/Prospects/Search"

		returnVal = myRestAPIHelper.PostRentManagerData(Of RentManagerProspectListing.ProspectInfo)(RestURL, APIToken, Controller, getOptions)

		' The result list is serialized to JSON, and an empty string is stored when the search
		' returned no list.
		If returnVal.ValueList IsNot Nothing Then
			returnVal.ReturnDataAsJSON = JsonConvert.SerializeObject(returnVal.ValueList)
		Else
			returnVal.ReturnDataAsJSON = String.Empty
		End If
		Return returnVal

	End Function
End Class
