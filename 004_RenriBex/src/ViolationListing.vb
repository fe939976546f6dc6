' Builds violation mailing rows with one row per tenant, using the tenant's own name and address.
' GetTenantsForViolations queries tenant search for the given tenant IDs. The base class passes
' each returned tenant to PushRecipientsToDataTable, which fills the name columns and lets the
' base fill the shared ones.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class ViolationListing
    Inherits RentManagerViolationListing

    Public Sub New(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties), AddressTypeID As Integer)
        ' Contact addresses and merging do not apply to tenant rows, so they are fixed at False
        ' and Separate.
        MyBase.New(RestURL, APIToken, PropertyIDs, AddressTypeID, False, ContactEnvelopOption.Separate)
    End Sub

    Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable, violation As Violations, joRecipient As JObject)
        Dim newRow As DataRow = dt.NewRow()
        Dim recipientAddressToUse As JToken
        ' Nothing is passed for the contact, so only the tenant's data is available for choosing
        ' the address.
        recipientAddressToUse = GetAddressByAddressType(Nothing, joRecipient)

        newRow("FirstName") = joRecipient("FirstName")
        newRow("LastName") = joRecipient("LastName")
        newRow("Resident") = FullNameFormatter.Default(joRecipient("FirstName").ToString(), joRecipient("LastName").ToString())

        PopulateCommonRecipientColumns(newRow, joRecipient, violation, recipientAddressToUse)
        dt.Rows.Add(newRow)
    End Sub

    ''' <summary>
    ''' Tenant rows need no columns beyond the base set.
    ''' </summary>
    Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
    End Sub

    Protected Overrides Function GetRecipientsForViolations(tenantIDs As IList(Of Tenants)) As PFDataResponse
        Return GetTenantsForViolations(tenantIDs)
    End Function

    Public Function GetTenantsForViolations(tenantIDs As IList(Of Tenants)) As PFDataResponse

        Dim rmHelper As New RentManagerAPIHelper
        Dim endPoint As String
        Dim prDataResponse As New PFDataResponse(Of TenantInfo)
        Dim dtTenants As New DataTable
        Dim FilterExpression As String = String.Empty

        ' An empty tenant list leaves the filter empty, so the search is not limited by TenantID.
        ' The trailing semicolon is trimmed below.
        If tenantIDs.Count > 0 Then
            FilterExpression = "TenantID,in,(" & Tenants.ConvertTenantListToString(tenantIDs) & ");"
        End If
        FilterExpression = FilterExpression.TrimEnd(";")

        endPoint = "/Tenants/Search"

        Dim getOptions As New RentManagerAPIHelper.GetOptionsModel
        getOptions.FilterExpression = FilterExpression
        ' Only tenant-level addresses are embedded, and the fields must match the properties of
        ' TenantInfo.
        getOptions.Embeds = "Addresses,Balance,Color"
        getOptions.Fields = "Balance,TenantID,PropertyID,Name,FirstName,LastName,Status,Addresses(AddressTypeID,Street,City,State,PostalCode,IsPrimary),Color(ColorID,Name),StatementMethod"

        prDataResponse = rmHelper.PostRentManagerData(Of TenantInfo)(RestURL, APIToken, endPoint, getOptions)

        ' ReturnDataAsJSON becomes an empty string when no value list came back.
        If prDataResponse.ValueList IsNot Nothing Then
            prDataResponse.ReturnDataAsJSON = JsonConvert.SerializeObject(prDataResponse.ValueList)
        Else
            prDataResponse.ReturnDataAsJSON = String.Empty
        End If

        Return prDataResponse
    End Function

End Class
