' Builds recipient rows for vendor contacts. GetVendors, reached through GetRecipientsForListing,
' fetches vendors with their contacts, addresses and 1099 category, and rewrites each contact's
' type name from a separate contact-type lookup. For each vendor JSON object,
' PushRecipientsToDataTable narrows the contacts by the configured type and writes either one
' merged row or one row per contact through CreateRow. AddCustomColumns declares the seven contact
' columns that CreateRow writes by name, so the table must hold them before rows are pushed.
Imports RenriBex.Common.ContactEnvelope
Imports System.Data
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports System.Linq

Public Class VendorContactListing
    Inherits RentManagerVendorListing

    ''' <summary>
    ''' A value of -1 selects every contact. Any other value is either resolved through
    ''' ContactTypeAddonFactory or matched against each contact's ContactTypeID.
    ''' </summary>
    Private ReadOnly _contactTypeID As Integer
    ''' <summary>
    ''' Compared with "active" and "notActive" in GetVendors; any other value requests vendors of
    ''' every status.
    ''' </summary>
    Private ReadOnly _vendorStatus As String

    Public Sub New(RestURL As String, APIToken As String, AddressTypeID As Integer,
                    ContactTypeID As Integer, UseContactAddress As Boolean,
                    ContactEnvelopOption As ContactEnvelopOption, VendorStatus As String)

        MyBase.New(RestURL, APIToken, AddressTypeID, UseContactAddress, ContactEnvelopOption)

        _contactTypeID = ContactTypeID
        _vendorStatus = VendorStatus
    End Sub

    ''' <summary>
    ''' Adds zero or more rows for one vendor. In Merge mode with at least one matching contact, a
    ''' single row is written; otherwise one row is written per matching contact, so a vendor with
    ''' no matches adds nothing in either mode.
    ''' </summary>
    Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable,
                                                       joRecipient As JObject)
        Dim contactsFiltered As List(Of JToken)

        If _contactTypeID = -1 Then
            contactsFiltered = joRecipient("Contacts").ToList()
        Else
            ' When an addon exists, the type is marked by a boolean flag on the contact, named by
            ' RentManagerKey. Contacts that lack that key or hold false are dropped.
            Dim contactTypeAddon = ContactTypeAddonFactory.GetContactTypeAddon(_contactTypeID)
            If contactTypeAddon IsNot Nothing Then
                contactsFiltered = joRecipient("Contacts") _
                    .Where(Function(x) x(contactTypeAddon.RentManagerKey) IsNot Nothing AndAlso
                        x.Value(Of Boolean)(contactTypeAddon.RentManagerKey)).ToList()
            Else
                ' Without an addon, types are compared as text, so a ContactTypeID of 7 in the
                ' JSON matches a filter of 7 through "7" = "7".
                contactsFiltered = joRecipient("Contacts") _
                    .Where(Function(x) CStr(x("ContactTypeID")) = _contactTypeID.ToString()).ToList()
            End If
        End If

        If ContactEnvelopOption = ContactEnvelopOption.Merge AndAlso contactsFiltered.Count <> 0 Then
            'get address once, the first available address based on address type
            Dim jtAddress = GetAddressByAddressType(Nothing, joRecipient)

            Dim mergedContactFirstName As String = String.Empty
            Dim mergedContactLastName As String = String.Empty
            Dim mergedContactType As String = String.Empty
            Dim mergedContactVendorFirstName As String = String.Empty
            Dim mergedContactVendorLastName As String = String.Empty
            Dim contactIsOnStatement As Boolean = False
            Dim contactIsPrimary As Boolean = False
            Dim contactIsActive As Boolean = False

            ' A lone contact keeps its own name, type name and flags. A missing flag token falls
            ' back to False through If.
            If contactsFiltered.Count = 1 Then
                Dim Contact As JToken = contactsFiltered.FirstOrDefault()
                If Contact IsNot Nothing Then
                    mergedContactFirstName = Contact("FirstName")
                    mergedContactLastName = Contact("LastName")
                    mergedContactType = Contact("ContactType")("Name")
                    mergedContactType = Contact("ContactType")("Name")
                    contactIsOnStatement = If(Contact("IsShowOnBill"), False)
                    contactIsPrimary = If(Contact("IsPrimary"), False)
                    contactIsActive = If(Contact("IsActive"), False)
                End If
            Else
                ' With two or more contacts, the names come from MergeContactNames as a pair and
                ' the type name from GetContactTypeName. Each flag is True when any contact has
                ' it, so contacts with IsPrimary false, true, false give a primary merged row.
                Dim mergedNames = ContactEnvelopeNameHelper.MergeContactNames(contactsFiltered)
                mergedContactFirstName = mergedNames.Item1
                mergedContactLastName = mergedNames.Item2
                mergedContactType = ContactEnvelopeNameHelper.GetContactTypeName(_contactTypeID, contactsFiltered)
                contactIsOnStatement = contactsFiltered.Any(Function(c) CBool(If(c("IsShowOnBill"), False)))
                contactIsPrimary = contactsFiltered.Any(Function(c) CBool(If(c("IsPrimary"), False)))
                contactIsActive = contactsFiltered.Any(Function(c) CBool(If(c("IsActive"), False)))
            End If
            mergedContactVendorFirstName = joRecipient("FirstName")
            mergedContactVendorLastName = joRecipient("LastName")

            ' The merged row carries ContactID -1 and the configured filter as ContactTypeID,
            ' which is also -1 when all types were merged.
            CreateRow(dt, joRecipient,
                         mergedContactFirstName, mergedContactLastName,
                         jtAddress,
                         -1,
                         _contactTypeID,
                         mergedContactType,
                         mergedContactVendorFirstName,
                         mergedContactVendorLastName,
                         contactIsOnStatement,
                         contactIsPrimary,
                         contactIsActive)
        Else
            ' This branch runs in Separate mode, or in Merge mode with no matches, where it loops
            ' zero times. Each contact gets its own address lookup, ID, type ID and type name. A
            ' contact without a ContactType object gets an empty type name.
            For Each Contact As JObject In contactsFiltered
                Dim jtAddress = GetAddressByAddressType(Contact, joRecipient)

                Dim vendorFirstName As String = joRecipient("FirstName")
                Dim vendorLastName As String = joRecipient("LastName")
                Dim contactOnStatement As Boolean = If(Contact("IsShowOnBill"), False)
                Dim contactPrimary As Boolean = If(Contact("IsPrimary"), False)
                Dim contactActive As Boolean = If(Contact("IsActive"), False)

                CreateRow(dt, joRecipient,
                             Contact("FirstName"), Contact("LastName"),
                             jtAddress,
                             Contact("ContactID"),
                             Contact("ContactTypeID"),
                             If(Contact("ContactType") IsNot Nothing, Contact("ContactType")("Name"), String.Empty),
                             vendorFirstName,
                             vendorLastName,
                             contactOnStatement,
                             contactPrimary,
                             contactActive)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes one row: the given names and the vendor name first, then the base class's shared
    ''' recipient and address columns, then the contact columns and the vendor's payment and 1099
    ''' fields. ContactVendor is formatted from firstName and lastName.
    ''' </summary>
    Private Sub CreateRow(ByRef dt As DataTable,
                           joRecipient As JObject,
                           firstName As String,
                           lastName As String,
                           jtAddress As JToken,
                           contactID As Integer,
                           contactTypeID As Integer,
                           contactType As String,
                           contactVendorFirstName As String,
                           contactVendorLastName As String,
                           contactIsOnStatement As Boolean,
                           contactIsPrimary As Boolean,
                           contactIsActive As Boolean)

        Dim dr As DataRow = dt.NewRow()

        dr("FirstName") = firstName
        dr("LastName") = lastName
        dr("Vendor") = joRecipient("Name")

        PopulateCommonRecipientColumns(dr, joRecipient, jtAddress)

        'custom columns
        dr("ContactID") = contactID
        dr("ContactTypeID") = contactTypeID
        dr("ContactType") = contactType
        dr("ContactVendor") = FullNameFormatter.Default(firstName, lastName)
        dr("ContactIsOnStatement") = contactIsOnStatement
        dr("ContactIsPrimary") = contactIsPrimary
        dr("ContactIsActive") = contactIsActive

        dr("PaymentMethod") = joRecipient("PaymentMethod").ToString
        dr("IsActive") = joRecipient("IsActive").ToString
        dr("Is1099") = joRecipient("Is1099").ToString
        ' The 1099 category is optional. With no category or no Description, the column gets an
        ' empty string rather than null.
        Dim vendor1099Category = joRecipient("Vendor1099Category")
        dr("Vendor1099Category") = If(vendor1099Category?("Description") IsNot Nothing,
                                        vendor1099Category("Description").ToString(), "")
        dt.Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' The column types match what CreateRow stores: integers for the two IDs, strings for the
    ''' names, and booleans for the three flags.
    ''' </summary>
    Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
        dt.Columns.Add("ContactID", Type.GetType("System.Int32"))
        dt.Columns.Add("ContactTypeID", Type.GetType("System.Int32"))
        dt.Columns.Add("ContactType", Type.GetType("System.String"))
        dt.Columns.Add("ContactVendor", Type.GetType("System.String"))
        dt.Columns.Add("ContactIsOnStatement", Type.GetType("System.Boolean"))
        dt.Columns.Add("ContactIsPrimary", Type.GetType("System.Boolean"))
        dt.Columns.Add("ContactIsActive", Type.GetType("System.Boolean"))
    End Sub

    Protected Overrides Function GetRecipientsForListing() As PFDataResponse
        Return GetVendors()
    End Function

    ''' <summary>
    ''' Posts one vendor search to /Vendors/Search, then patches the returned JSON before handing it
    ''' back. Only "active" and "notActive" add an IsActive filter; any other status leaves the
    ''' filter empty.
    ''' </summary>
    Public Function GetVendors() As PFDataResponse
        'Get a list of all Vendors.  Placed here in separate function for clean coding.
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim svcEndpoint As String
        Dim PFDR As New PFDataResponse(Of VendorContactInfo)
        Dim sFilterExpression As String = ""
        Dim contactFieldList As String

        Select Case _vendorStatus
            Case "active"
                sFilterExpression = "IsActive,eq,true"
            Case "notActive"
                sFilterExpression = "IsActive,eq,false"
        End Select

        ' The "Contacts." prefix moves every address embed and field onto the contacts. With
        ' UseContactAddress True, the embeds read
        ' "Vendor1099Category,Contacts,Contacts.Addresses,Contacts.ContactType", and the fields
        ' ask for Contacts.Addresses.Street and the like instead of the vendor's own
        ' Addresses.Street.
        contactFieldList = If(UseContactAddress, "Contacts.", String.Empty)

        Dim oRequestOptions As New RentManagerAPIHelper.GetOptionsModel With {
            .Embeds = "Vendor1099Category,Contacts," & contactFieldList & "Addresses,Contacts.ContactType",
            .Fields = $"VendorID,Name,PaymentMethod,IsActive,Is1099,Vendor1099Category(Description)," &
                      $"{contactFieldList}Addresses.AddressTypeID,{contactFieldList}Addresses.Street," &
                      $"{contactFieldList}Addresses.City,{contactFieldList}Addresses.State,{contactFieldList}Addresses.PostalCode," &
                      $"{contactFieldList}Addresses.IsPrimary," &
                      "Contacts(ContactID,ContactTypeID,FirstName,LastName,Email,ParentID,IsShowOnBill,IsActive,IsPrimary),Contacts.ContactType.Name",
            .FilterExpression = sFilterExpression
        }

        svcEndpoint = "/Vendors/Search"
        PFDR = RMAPIHelper.PostRentManagerData(Of VendorContactInfo)(RestURL, APIToken, svcEndpoint, oRequestOptions)

        ' Contact type names come from a separate lookup of Vendor contact types, keyed by ID.
        ' When an ID repeats, the first name seen is kept.
        Dim contactTypeLookup As New ContactType
        Dim dtContactTypes As DataTable = contactTypeLookup.GetContactTypes(RestURL, APIToken, "Vendor")

        Dim contactTypeMap As New Dictionary(Of Integer, String)
        For Each dr As DataRow In dtContactTypes.Rows
            Dim contactTypeID As Integer = Convert.ToInt32(dr("ContactTypeID"))
            Dim contactTypeName As String = dr("Name").ToString()
            If Not contactTypeMap.ContainsKey(contactTypeID) Then
                contactTypeMap.Add(contactTypeID, contactTypeName)
            End If
        Next

        ' Each contact's ContactType is replaced with an object holding only Name, which
        ' PushRecipientsToDataTable reads as ContactType.Name. An ID missing from the lookup gives
        ' an empty name, and vendors with no Contacts array are skipped.
        Dim jaVendors As JArray = JArray.Parse(PFDR.ReturnDataAsJSON)
        For Each jo As JObject In jaVendors
            Dim jaVendorContacts As JArray = CType(jo("Contacts"), JArray)
            If jaVendorContacts IsNot Nothing Then
                For Each joContact As JObject In jaVendorContacts
                    Dim contactTypeID As Integer = joContact("ContactTypeID").Value(Of Integer)()
                    Dim contactTypeName As String = If(contactTypeMap.ContainsKey(contactTypeID), contactTypeMap(contactTypeID), "")
                    joContact("ContactType") = New JObject(
                        New JProperty("Name", contactTypeName)
                    )
                Next
            End If
        Next

        'replace return data with modified json
        PFDR.ReturnDataAsJSON = jaVendors.ToString(Newtonsoft.Json.Formatting.None)

        Return PFDR
    End Function

    ''' <summary>
    ''' Typed shape passed to PostRentManagerData for the vendor search. It adds the contact list,
    ''' with each contact's flags, type and addresses, to the base vendor fields.
    ''' </summary>
    Private Class VendorContactInfo
        Inherits RentManagerVendorListing.VendorInfo

        'NOTE: these properties will auto map? to JSON fields by name.
        Property Contacts As List(Of Contact)

        Friend Class Contact
            Property ContactID As Integer
            Property FirstName As String
            Property LastName As String
            Property ContactType As ContactType
            Property ContactTypeID As Integer
            Property IsShowOnBill As Boolean
            Property IsActive As Boolean
            Property IsPrimary As Boolean
            Property Email As String
            Property ParentID As Integer
            Property Addresses As IList(Of Address)
        End Class

        Friend Class ContactType
            Property Name As String
        End Class
    End Class

End Class
