' Turns Rent Manager tenant search results into one DataTable row per tenant, with no contact
' columns. GetTenantsForProperties builds the same property, status and balance filter as the
' contact listing. It posts a /Tenants/Search request with addresses, balance and color embedded,
' and returns the list as JSON. PushRecipientsToDataTable then writes each tenant's names,
' Resident and the base class's shared columns.
Imports System.Collections.Generic
Imports System.Data
Imports System.Net.NetworkInformation
Imports System.Security.AccessControl
Imports System.Security.Permissions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class TenantListing
	Inherits RentManagerRecipientListing

	''' <summary>
	''' Contact address use is fixed to False and the envelope option to Separate, because this
	''' listing never reads contacts.
	''' </summary>
	Public Sub New(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties), BalanceThreshold As Decimal, AddressTypeID As Integer)
		MyBase.New(RestURL, APIToken, PropertyIDs, BalanceThreshold, AddressTypeID, False, ContactEnvelopOption.[Separate])
	End Sub

	''' <summary>
	''' Each tenant gives exactly one row, addressed by GetAddressByAddressType with no contact.
	''' </summary>
	Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable, joRecipient As JObject, dcRentBalance As Decimal)
		Dim dr As DataRow = Dt.NewRow()
		Dim TenantAddress = GetAddressByAddressType(Nothing, joRecipient)


		dr("FirstName") = joRecipient("FirstName")
		dr("LastName") = joRecipient("LastName")
		' Resident is formatted from the tenant's own first and last names.
		dr("Resident") = FullNameFormatter.Default(joRecipient("FirstName").ToString(), joRecipient("LastName").ToString())
		PopulateCommonRecipientColumns(dr, joRecipient, dcRentBalance, TenantAddress)

		dt.Rows.Add(dr)
	End Sub

	''' <summary>
	''' No columns are added, so rows hold only the base class's columns.
	''' </summary>
	Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
		' Do nothing. No custom columns for tenant listing.
	End Sub

    Protected Overrides Function GetRecipientsForProperties(IncludeTenantStatuses As IList(Of Tenants.TenantStatus)) As PFDataResponse
        Return GetTenantsForProperties(IncludeTenantStatuses)
    End Function

    Public Function GetTenantsForProperties(IncludeTenantStatuses As IList(Of Tenants.TenantStatus)) As PFDataResponse
        Dim APIHelper As RentManagerAPIHelper = New RentManagerAPIHelper
        Dim oResponse As New PFDataResponse(Of TenantInfo)
        Dim oDataTable As New DataTable
        Dim filter As String = String.Empty

        'add filter based on Tenant Statuses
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

            'remove the trailing ';' to avoid empty filter returns all records -Pay 5875
            filter = filter.TrimEnd(";"c)
        End If


        Dim requestUri As String = "/Tenants/Search"
		' Addresses are embedded only at tenant level here, selected by the same address fields as
		' the contact listing's tenant-address case.
		Dim body = New RentManagerAPIHelper.GetOptionsModel With {
			.FilterExpression = filter,
			.Embeds = "Addresses,Balance,Color",
			.Fields = "Balance,TenantID,PropertyID,Name,FirstName,LastName,Status,Addresses(AddressTypeID,Street,City,State,PostalCode,IsPrimary),Color(ColorID,Name),StatementMethod"
		}

		oResponse = APIHelper.PostRentManagerData(Of TenantInfo)(RestURL, APIToken, requestUri, body)
        If oResponse.ValueList IsNot Nothing Then
            ' Serializes the typed TenantInfo list so callers get JSON; a missing list gives an
            ' empty string.
            oResponse.ReturnDataAsJSON = JsonConvert.SerializeObject(oResponse.ValueList)
        Else
            oResponse.ReturnDataAsJSON = String.Empty ' Handle the case where ValueList is null
        End If

        Return oResponse
    End Function
End Class
