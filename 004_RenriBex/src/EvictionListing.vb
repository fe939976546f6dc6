' Produces one mailing row per eviction tenant, addressed to the tenant directly.
' GetRecipientsForEvictions fetches the tenants with addresses, balance and color through the
' tenant search. PushRecipientsToDataTable turns each tenant JSON object into a row of name
' columns plus the common columns filled by the inherited helper. No extra columns are added, and
' the constructor switches off contact addresses and envelope merging.
Imports Newtonsoft.Json.Linq

Public Class EvictionListing
    Inherits RentManagerEvictionListing

    Sub New(RestURL As String, APIToken As String, ByVal PropertyIDs As List(Of Properties), ByVal AddressTypeID As Integer)
        MyBase.New(RestURL, APIToken, PropertyIDs, AddressTypeID, False, ContactEnvelopOption.Separate)
    End Sub

    Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable, ByVal eviction As Evictions, joRecipient As JObject)
        Dim dr As DataRow
        dr = dt.NewRow
        ' Nothing as the contact takes the address from the tenant object itself.
        Dim address = GetAddressByAddressType(Nothing, joRecipient)

        dr("FirstName") = joRecipient("FirstName")
        dr("LastName") = joRecipient("LastName")
        dr("Resident") = FullNameFormatter.Default(joRecipient("FirstName").ToString, joRecipient("LastName").ToString)
        PopulateCommonRecipientColumns(dr, joRecipient, eviction, address)
        dt.Rows.Add(dr)
    End Sub

    Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
    End Sub

    Protected Overrides Function GetRecipientsForEvictions(tenantIDs As IList(Of Tenants)) As PFDataResponse
        Return GetTenantsForEvictions(tenantIDs)
    End Function


    ''' <summary>
    ''' Applies the same filter rules as the contact query: an empty tenant list sends no filter,
    ''' and the trailing semicolon is removed. Addresses here are always the tenant's own.
    ''' </summary>
    Public Function GetTenantsForEvictions(tenantIDs As IList(Of Tenants)) As PFDataResponse
        Dim s As String
        Dim placeholder As String
        Dim data As New DataTable
        Dim api As New RentManagerAPIHelper
        Dim rmDataResp As New PFDataResponse(Of TenantInfo)
        Dim filterExpression = String.Empty
        If tenantIDs.Count Then
            placeholder = Tenants.ConvertTenantListToString(tenantIDs)
            filterExpression = $"TenantID,in,({placeholder});"
        End If

        filterExpression = filterExpression.TrimEnd(";")
        s = "/Tenants/Search"
        Dim options As New RentManagerAPIHelper.GetOptionsModel With {
        .FilterExpression = filterExpression,
        .Embeds = "Addresses,Balance,Color",
        .Fields = "Balance,TenantID,PropertyID,Name,FirstName,LastName,Status,Addresses(AddressTypeID,Street,City,State,PostalCode,IsPrimary),Color(ColorID,Name),StatementMethod"
    }
        rmDataResp = api.PostRentManagerData(Of TenantInfo)(RestURL, APIToken, s, options)

        If rmDataResp.ValueList IsNot Nothing Then
            rmDataResp.ReturnDataAsJSON = Newtonsoft.Json.JsonConvert.SerializeObject(rmDataResp.ValueList)
        Else
            rmDataResp.ReturnDataAsJSON = String.Empty 'failed request
        End If
        Return rmDataResp
    End Function

End Class
