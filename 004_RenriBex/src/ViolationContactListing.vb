' Builds violation mailing rows for the contacts attached to each tenant, not for the tenants
' themselves. GetTenantContactsForViolations fetches tenants with their embedded contacts,
' addresses and contact type names through the API helper. The base class then hands each tenant's
' JSON to PushRecipientsToDataTable, which filters the contacts by the configured contact type.
' Depending on the envelope option, it writes one merged row per tenant or one row per contact.
' AddCustomColumns must have created the contact columns before CreateRow fills them.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class ViolationContactListing
    Inherits RentManagerViolationListing

    ''' <summary>
    ''' A value of -1 selects every contact; any other value is resolved to an add-on flag or
    ''' compared against ContactTypeID.
    ''' </summary>
    Private ReadOnly _contactTypeID As Integer

    Public Sub New(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties), AddressTypeID As Integer, ContactTypeID As Integer, UseContactAddress As Boolean, ContactEnvelopOption As ContactEnvelopOption)
        MyBase.New(RestURL, APIToken, PropertyIDs, AddressTypeID, UseContactAddress, ContactEnvelopOption)
        _contactTypeID = ContactTypeID
    End Sub

    ''' <summary>
    ''' Filtering always runs first, so both the merged branch and the per-contact branch see the
    ''' same contact subset.
    ''' </summary>
    Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable, violation As Violations, joRecipient As JObject)
        Dim contacts As List(Of JToken)
        ' A contact type of -1 means no filtering, so every embedded contact is kept.
        If _contactTypeID = -1 Then
            contacts = joRecipient("Contacts").ToList()
        Else
            ' When an add-on exists for the type, a contact matches only if its flag under the
            ' add-on's key is present and true; a missing key excludes it.
            Dim typeAddon = ContactTypeAddonFactory.GetContactTypeAddon(_contactTypeID)
            If typeAddon IsNot Nothing Then
                contacts = joRecipient("Contacts").Where(Function(c) c(typeAddon.RentManagerKey) IsNot Nothing AndAlso c(typeAddon.RentManagerKey).Value(Of Boolean)()).ToList()
            Else
                ' The comparison is made as strings, so for a type of 3 a contact matches only
                ' when its ContactTypeID token converts to "3".
                contacts = joRecipient("Contacts").Where(Function(contact) CType(contact("ContactTypeID"), String) = _contactTypeID.ToString()).ToList()
            End If
        End If

        ' Merging needs at least one contact. With zero contacts the code falls through to the
        ' loop below, which then adds no rows, so a tenant with no matching contacts produces
        ' nothing.
        If Me.ContactEnvelopOption = RenriBex.ContactEnvelopOption.Merge AndAlso contacts.Count <> 0 Then
            ' The merged row is addressed from the tenant; Nothing is passed where the per-contact
            ' branch passes the contact.
            Dim recipientAddressToUse As JToken = GetAddressByAddressType(Nothing, joRecipient)
            Dim mergedFirstName As String = String.Empty
            Dim mergedLastName As String = String.Empty
            Dim mergedContactTypeName As String = String.Empty
            Dim joRecipientFirstName As String = String.Empty
            Dim joRecipientLastName As String = String.Empty
            Dim contactIsOnStatement As Boolean = False
            Dim contactIsPrimary As Boolean = False
            Dim contactIsActive As Boolean = False

            ' A lone contact keeps its own names and type name, while two or more are combined by
            ' the helper.
            If contacts.Count = 1 Then
                Dim singleContact As JToken = contacts.FirstOrDefault()

                If singleContact IsNot Nothing Then
                    mergedFirstName = singleContact("FirstName")
                    mergedLastName = singleContact("LastName")
                    mergedContactTypeName = singleContact("ContactType")("Name")
                    ' If(token, False) substitutes False when the key is absent, so a missing flag
                    ' reads as False rather than failing the cast.
                    contactIsOnStatement = CType(If(singleContact("IsShowOnBill"), False), Boolean)
                    contactIsPrimary = CType(If(singleContact("IsPrimary"), False), Boolean)
                    contactIsActive = CType(If(singleContact("IsActive"), False), Boolean)
                End If
            Else
                Dim mergedContactNames = ContactEnvelopeNameHelper.MergeContactNames(contacts)
                mergedFirstName = mergedContactNames.Item1
                mergedLastName = mergedContactNames.Item2
                mergedContactTypeName = ContactEnvelopeNameHelper.GetContactTypeName(_contactTypeID, contacts)
                ' Each merged flag is true when any one of the contacts has it set; for example,
                ' one primary contact among three makes ContactIsPrimary true.
                contactIsOnStatement = contacts.Any(Function(c) CType(If(c("IsShowOnBill"), False), Boolean))
                contactIsPrimary = contacts.Any(Function(c) CType(If(c("IsPrimary"), False), Boolean))
                contactIsActive = contacts.Any(Function(c) CType(If(c("IsActive"), False), Boolean))
            End If

            joRecipientFirstName = joRecipient("FirstName")
            joRecipientLastName = joRecipient("LastName")
            ' The merged row carries -1 as its ContactID because it stands for several contacts,
            ' and it uses the configured type ID instead of any one contact's.
            CreateRow(dt, violation, joRecipient, mergedFirstName, mergedLastName, recipientAddressToUse, -1, _contactTypeID, mergedContactTypeName, joRecipientFirstName, joRecipientLastName, contactIsOnStatement, contactIsPrimary, contactIsActive)
        Else
            ' Separate mode, or an empty merge, writes one row per matching contact, each with its
            ' own ID, type and flags.
            For Each contact As JObject In contacts
                Dim recipientAddressToUse As JToken = GetAddressByAddressType(contact, joRecipient)
                ' A contact without an embedded ContactType gets an empty type name here instead
                ' of a lookup on a missing token.
                CreateRow(dt, violation, joRecipient, contact("FirstName"), contact("LastName"), recipientAddressToUse,
                          contact("ContactID"), contact("ContactTypeID"), If(contact("ContactType") IsNot Nothing, contact("ContactType")("Name"), String.Empty),
                          joRecipient("FirstName"), joRecipient("LastName"),
                          CType(If(contact("IsShowOnBill"), False), Boolean),
                          CType(If(contact("IsPrimary"), False), Boolean),
                          CType(If(contact("IsActive"), False), Boolean))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes a single row. FirstName, LastName and Resident describe the contact, while
    ''' ContactTenant holds the owning tenant's formatted name.
    ''' </summary>
    Private Sub CreateRow(ByRef dt As DataTable, violation As Violations, joRecipient As JObject,
                          firstName As String, lastName As String, jtAddress As JToken,
                          contactID As Integer, contactTypeID As Integer, contactType As String,
                          contactTenantFirstName As String, contactTenantLastName As String,
                          contactIsOnStatement As Boolean, contactIsPrimary As Boolean, contactIsActive As Boolean)
        Dim newRow As DataRow = dt.NewRow()

        newRow("FirstName") = firstName
        newRow("LastName") = lastName
        newRow("Resident") = FullNameFormatter.Default(firstName, lastName)

        ' The base class fills the columns shared with the plain tenant listing, including the
        ' address from jtAddress.
        PopulateCommonRecipientColumns(newRow, joRecipient, violation, jtAddress)

        newRow("ContactID") = contactID
        newRow("ContactTypeID") = contactTypeID
        newRow("ContactType") = contactType
        newRow("ContactTenant") = FullNameFormatter.Default(contactTenantFirstName, contactTenantLastName)
        newRow("ContactIsOnStatement") = contactIsOnStatement
        newRow("ContactIsPrimary") = contactIsPrimary
        newRow("ContactIsActive") = contactIsActive

        dt.Rows.Add(newRow)
    End Sub

    ''' <summary>
    ''' These column names and types must match the ones CreateRow writes, or assigning to newRow
    ''' will fail.
    ''' </summary>
    Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
        dt.Columns.Add("ContactID", Type.GetType("System.Int32"))
        dt.Columns.Add("ContactTypeID", Type.GetType("System.Int32"))
        dt.Columns.Add("ContactType", Type.GetType("System.String"))
        dt.Columns.Add("ContactTenant", Type.GetType("System.String"))
        dt.Columns.Add("ContactIsOnStatement", Type.GetType("System.Boolean"))
        dt.Columns.Add("ContactIsPrimary", Type.GetType("System.Boolean"))
        dt.Columns.Add("ContactIsActive", Type.GetType("System.Boolean"))
    End Sub

    Protected Overrides Function GetRecipientsForViolations(tenantIDs As IList(Of Tenants)) As PFDataResponse
        Return GetTenantContactsForViolations(tenantIDs)
    End Function

    Public Function GetTenantContactsForViolations(tenantIDs As IList(Of Tenants)) As PFDataResponse
        Dim rmHelper As New RentManagerAPIHelper
        Dim endPoint As String
        Dim prDataResponse As New PFDataResponse(Of TenantContactInfo)
        Dim FilterExpression As String = String.Empty

        ' With an empty tenant list the filter stays empty, so the search is not limited by
        ' TenantID.
        If tenantIDs.Count > 0 Then
            FilterExpression = "TenantID,in,(" & Tenants.ConvertTenantListToString(tenantIDs) & ");"
        End If
        ' This strips the trailing separator, so one clause becomes "TenantID,in,(...)" with no
        ' trailing semicolon.
        FilterExpression = FilterExpression.TrimEnd(";")

        endPoint = "/Tenants/Search"

        ' When contact addresses are used, each address embed and field gains the prefix, so
        ' "Addresses.Street" becomes "Contacts.Addresses.Street" and the tenant's own addresses
        ' are not requested.
        Dim first As String = If(UseContactAddress, "Contacts.", String.Empty)
        Dim getOptions As New RentManagerAPIHelper.GetOptionsModel
        getOptions.FilterExpression = FilterExpression
        getOptions.Embeds = "Contacts,Balance,Color," & first & "Addresses,Contacts.ContactType,"
        ' These fields must stay in step with the properties of TenantContactInfo, which the
        ' response is deserialized into.
        getOptions.Fields = "Balance,TenantID,PropertyID,LastName,FirstName,Name,StatementMethod,Status,Color(ColorID,Name)," & first & "Addresses.AddressTypeID," & first & "Addresses.Street," & first & "Addresses.City," & first & "Addresses.State," & first & "Addresses.PostalCode," & first & "Addresses.IsPrimary,Contacts(ContactID,ContactTypeID,FirstName,LastName,Email,ParentID,IsShowOnBill,IsActive,IsPrimary),Contacts.ContactType.Name"
        getOptions.PageNumber = -1
        getOptions.PageSize = -1
        Dim sParams As String = Newtonsoft.Json.JsonConvert.SerializeObject(getOptions)

        prDataResponse = rmHelper.PostRentManagerData(Of TenantContactInfo)(RestURL, APIToken, endPoint, getOptions)

        ' Callers get the value list as JSON text, or an empty string when the request returned no
        ' list.
        If prDataResponse.ValueList IsNot Nothing Then
            prDataResponse.ReturnDataAsJSON = Newtonsoft.Json.JsonConvert.SerializeObject(prDataResponse.ValueList)
        Else
            prDataResponse.ReturnDataAsJSON = String.Empty
        End If

        Return prDataResponse
    End Function

    ''' <summary>
    ''' Holds the deserialized shape of a tenant search result that includes its contacts, each with
    ''' its own type name and addresses.
    ''' </summary>
    Private Class TenantContactInfo
        Inherits TenantInfo

        Property Contacts As List(Of Contact)

        Class Contact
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

        Class ContactType
            Property Name As String
        End Class

    End Class

End Class
