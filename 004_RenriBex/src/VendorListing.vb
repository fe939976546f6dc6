' Builds one recipient row per vendor, without contacts. GetVendors, reached through
' GetRecipientsForListing, searches vendors with their addresses and 1099 category and stores the
' result as JSON. PushRecipientsToDataTable then fills a row for each vendor object. The base
' class is always set up with contact addresses off and separate envelopes, and no extra columns
' are added.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Data

Public Class VendorListing
    Inherits RentManagerVendorListing

    Private _vendorStatus As String

    Public Sub New(RestURL As String, APIToken As String, AddressTypeID As Integer, VendorStatus As String)

        MyBase.New(RestURL, APIToken, AddressTypeID, False, RenriBex.ContactEnvelopOption.Separate)

        _vendorStatus = VendorStatus
    End Sub

    ''' <summary>
    ''' The vendor name fills LastName, Name and Vendor. The address comes from the vendor alone,
    ''' since no contact is passed.
    ''' </summary>
    Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable,
                                                       joRecipient As JObject)
        Dim dr As DataRow = dt.NewRow()

        'get address once, the first available address based on address type
        Dim jtAddress = GetAddressByAddressType(Nothing, joRecipient)

        dr("LastName") = joRecipient("Name")
        dr("Name") = joRecipient("Name")
        dr("Vendor") = joRecipient("Name").ToString

        PopulateCommonRecipientColumns(dr, joRecipient, jtAddress)

        dr("PaymentMethod") = joRecipient("PaymentMethod").ToString
        dr("IsActive") = joRecipient("IsActive").ToString
        dr("Is1099") = joRecipient("Is1099").ToString

        ' A vendor without a 1099 category comes back as a JSON null, not as a missing key.
        Dim vendor1099Category = TryCast(joRecipient("Vendor1099Category"), JObject)
        dr("Vendor1099Category") = If(vendor1099Category?("Description") IsNot Nothing,
                                        vendor1099Category("Description").ToString(), "")

        dt.Rows.Add(dr)
    End Sub

    Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
    End Sub

    Protected Overrides Function GetRecipientsForListing() As PFDataResponse
        Return GetVendors()
    End Function

    ''' <summary>
    ''' Runs the same search as the contact listing, but with vendor-level addresses only. Status
    ''' "active" or "notActive" filters on IsActive; anything else, including Nothing, returns every
    ''' vendor.
    ''' </summary>
    Public Function GetVendors() As PFDataResponse
        'Get a list of all Vendors.  Placed here in separate function for clean coding.
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim svcEndpoint As String
        Dim PFDR As New PFDataResponse(Of VendorInfo)
        Dim sFilterExpression As String = ""

        Select Case _vendorStatus
            Case "active"
                sFilterExpression = "IsActive,eq,true"
            Case "notActive"
                sFilterExpression = "IsActive,eq,false"
            Case Else
                'all
                sFilterExpression = ""
        End Select

        Dim oRequestOptions As New RentManagerAPIHelper.GetOptionsModel With {
            .Embeds = "Vendor1099Category,Addresses",
            .Fields = "VendorID,Name,PaymentMethod,IsActive,Is1099,Vendor1099Category(Description),Addresses(AddressTypeID,Street,City,State,PostalCode,IsPrimary)",
            .FilterExpression = sFilterExpression
        }

        svcEndpoint = "/Vendors/Search"
        PFDR = RMAPIHelper.PostRentManagerData(Of VendorInfo)(RestURL, APIToken, svcEndpoint, oRequestOptions)
        ' The JSON is rebuilt by serializing the typed ValueList. When no list came back,
        ' ReturnDataAsJSON is set to an empty string.
        If PFDR.ValueList IsNot Nothing Then
            PFDR.ReturnDataAsJSON = JsonConvert.SerializeObject(PFDR.ValueList)
        Else
            PFDR.ReturnDataAsJSON = String.Empty
        End If
        Return PFDR
    End Function

End Class
