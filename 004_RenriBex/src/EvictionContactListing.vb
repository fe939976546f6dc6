' Turns eviction tenants from the Rent Manager tenant search into mailing rows addressed to the
' tenants' contacts rather than the tenants themselves. GetRecipientsForEvictions fetches tenants
' with their contacts embedded, and AddCustomColumns extends the table with contact columns.
' PushRecipientsToDataTable filters each tenant's contacts by the configured contact type, then
' either merges them into one row or writes one row per contact through CreateRow. The contact
' type ID from the constructor and the inherited UseContactAddress and ContactEnvelopOption
' settings steer both the query and the row layout.
Imports Newtonsoft.Json.Linq

Public Class EvictionContactListing
    Inherits RentManagerEvictionListing

    ''' <summary>
    ''' Contact type to keep. -1 keeps every contact of the tenant; any other value selects either
    ''' an addon flag or an exact ContactTypeID match.
    ''' </summary>
    Private ReadOnly _contactTypeID As Integer

    Sub New(RestURL As String, APIToken As String, ByVal PropertyIDs As List(Of Properties), ByVal AddressTypeID As Integer, ContactTypeID As Integer, UseContactAddress As Boolean, ContactEnvelopOption As ContactEnvelopOption)
        MyBase.New(RestURL, APIToken, PropertyIDs, AddressTypeID, UseContactAddress, ContactEnvelopOption)
        Me._contactTypeID = ContactTypeID
    End Sub

    ''' <summary>
    ''' Picks the tenant's contacts in one of three ways, then writes rows. For example, with
    ''' _contactTypeID 5 and no addon for 5, only contacts whose ContactTypeID is "5" remain; if an
    ''' addon exists, a contact stays only when the addon's flag property is present and true.
    ''' </summary>
    Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable, ByVal eviction As Evictions, joRecipient As JObject)
        Dim contacts As List(Of JToken)
        If _contactTypeID = -1 Then
            contacts = joRecipient("Contacts").ToList()
        Else
            Dim contactTypeAddon = ContactTypeAddonFactory.GetContactTypeAddon(_contactTypeID) 'get the cotact addon
            If contactTypeAddon IsNot Nothing Then
                ' The presence check drops contacts that lack the flag property before its value
                ' is read as a Boolean.
                contacts = joRecipient("Contacts").Where(Function(x) x(contactTypeAddon.RentManagerKey) IsNot Nothing AndAlso x(contactTypeAddon.RentManagerKey).Value(Of Boolean)).ToList()
            Else
                ' The contact's value is compared with the string form of the ID, so the match is
                ' done as text.
                contacts = joRecipient("Contacts").Where(Function(x) x("ContactTypeID") = _contactTypeID.ToString()).ToList()
            End If
        End If

        ' Count is used as a Boolean, so merging happens only when at least one contact passed the
        ' filter. With the merge option and zero contacts, control falls to the loop below, which
        ' adds no rows for this tenant.
        If ContactEnvelopOption = ContactEnvelopOption.LinkContactsShowOneEnvelop AndAlso contacts.Count Then
            ' Passing Nothing for the contact takes the address from the tenant object, since one
            ' envelope stands for several contacts.
            Dim address = GetAddressByAddressType(Nothing, joRecipient)

            Dim mergedFirstName As String = String.Empty
            Dim mergedLastName As String = String.Empty
            Dim mergedContactTypeName As String = String.Empty
            Dim mergedFirstNameTenant As String = String.Empty
            Dim mergedLastNameTenant As String = String.Empty
            Dim showAnyContactOnStatement As Boolean = False
            Dim showAnyContactIsPrimary As Boolean = False
            Dim showAnyContactIsActive As Boolean = False
            ' A single contact is copied as is, and each flag falls back to False when its
            ' property is missing.
            If contacts.Count = 1 Then
                Dim contact = contacts.FirstOrDefault()
                If contact IsNot Nothing Then
                    mergedFirstName = contact("FirstName")
                    mergedLastName = contact("LastName")
                    mergedContactTypeName = contact("ContactType")("Name")
                    showAnyContactOnStatement = If(contact("IsShowOnBill"), False)
                    showAnyContactIsPrimary = If(contact("IsPrimary"), False)
                    showAnyContactIsActive = If(contact("IsActive"), False)
                End If
            Else
                ' With two or more contacts, the helper combines the names and the type name, and
                ' each flag becomes true if any contact has it set.
                Dim mergedNames = ContactEnvelopeNameHelper.MergeContactNames(contacts)
                mergedFirstName = mergedNames.Item1
                mergedLastName = mergedNames.Item2
                mergedContactTypeName = ContactEnvelopeNameHelper.GetContactTypeName(_contactTypeID, contacts)
                showAnyContactOnStatement = contacts.Any(Function(c) If(c("IsShowOnBill"), False))
                showAnyContactIsPrimary = contacts.Any(Function(c) If(c("IsPrimary"), False))
                showAnyContactIsActive = contacts.Any(Function(c) If(c("IsActive"), False))
            End If

            mergedFirstNameTenant = joRecipient("FirstName")
            mergedLastNameTenant = joRecipient("LastName")

            ' Contact ID -1 marks the merged row, which belongs to no single contact. The type ID
            ' is the configured filter value, which is also -1 when all contacts were taken.
            CreateRow(dt, eviction, joRecipient, mergedFirstName, mergedLastName, address, -1, _contactTypeID, mergedContactTypeName, mergedFirstNameTenant, mergedLastNameTenant, showAnyContactOnStatement, showAnyContactIsPrimary, showAnyContactIsActive)
        Else
            ' In separate mode each contact gets its own row, with an address resolved for that
            ' contact and an empty type name when ContactType is absent.
            For Each contact As JObject In contacts
                Dim jtAddress = GetAddressByAddressType(contact, joRecipient)
                CreateRow(dt, eviction, joRecipient, contact("FirstName"), contact("LastName"), jtAddress, contact("ContactID"), contact("ContactTypeID"), If(contact("ContactType") IsNot Nothing, contact("ContactType")("Name"), String.Empty), joRecipient("FirstName"), joRecipient("LastName"), If(contact("IsShowOnBill"), False), If(contact("IsPrimary"), False), If(contact("IsActive"), False))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills the name columns and the common tenant columns, then the contact columns added in
    ''' AddCustomColumns. Resident holds the contact's formatted name, while ContactTenant holds the
    ''' tenant's own formatted name.
    ''' </summary>
    Private Sub CreateRow(ByRef dt As DataTable, eviction As Evictions, joRecipient As JObject, firstName As String, lastName As String, jtAddress As JToken, contactID As Integer, contactTypeID As Integer, contactType As String, contactTenantFirstName As String, contactTenantLastName As String, contactIsOnStatement As Boolean, contactIsPrimary As Boolean, contactIsActive As Boolean)
        Dim dr As DataRow
        dr = dt.NewRow
        dr("FirstName") = firstName
        dr("LastName") = lastName
        dr("Resident") = FullNameFormatter.Default(firstName, lastName)
        PopulateCommonRecipientColumns(dr, joRecipient, eviction, jtAddress)

        dr("ContactID") = contactID
        dr("ContactTypeID") = contactTypeID
        dr("ContactType") = contactType
        dr("ContactTenant") = FullNameFormatter.Default(contactTenantFirstName, contactTenantLastName)
        dr("ContactIsOnStatement") = contactIsOnStatement
        dr("ContactIsPrimary") = contactIsPrimary
        dr("ContactIsActive") = contactIsActive
        dt.Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' These names and types must match what CreateRow writes; assigning to a column that was never
    ''' added fails.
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

    Protected Overrides Function GetRecipientsForEvictions(tenantIDs As IList(Of Tenants)) As PFDataResponse
        Return GetTenantContactsForEvictions(tenantIDs)
    End Function

    ''' <summary>
    ''' Builds a tenant search limited to the given tenant IDs, embedding contacts and their type
    ''' names; an empty list sends no filter. UseContactAddress moves the address embed and fields
    ''' under Contacts, so Addresses.Street becomes Contacts.Addresses.Street and addresses come
    ''' from each contact instead of the tenant.
    ''' </summary>
    Public Function GetTenantContactsForEvictions(tenantIDs As IList(Of Tenants)) As PFDataResponse
        Dim s As String
        Dim placeholder As String
        Dim api As New RentManagerAPIHelper
        Dim rmDataResp As New PFDataResponse(Of TenantContactInfo)
        Dim filterExpression = String.Empty
        If tenantIDs.Count Then
            placeholder = Tenants.ConvertTenantListToString(tenantIDs)
            filterExpression = $"TenantID,in,({placeholder});"
        End If

        ' Removes the trailing semicolon the filter clause was built with.
        filterExpression = filterExpression.TrimEnd(";")
        s = "/Tenants/Search"
        Dim contactAddress = If(UseContactAddress, "Contacts.", String.Empty)

        Dim options As New RentManagerAPIHelper.GetOptionsModel With {
        .FilterExpression = filterExpression,
        .Embeds = $"Contacts,Balance,Color,{contactAddress}Addresses,Contacts.ContactType,",
        .Fields = $"Balance,TenantID,PropertyID,LastName,FirstName,Name,StatementMethod,Status,Color(ColorID,Name),{contactAddress}Addresses.AddressTypeID,{contactAddress}Addresses.Street,{contactAddress}Addresses.City,{contactAddress}Addresses.State,{contactAddress}Addresses.PostalCode,{contactAddress}Addresses.IsPrimary,Contacts(ContactID,ContactTypeID,FirstName,LastName,Email,ParentID,IsShowOnBill,IsActive,IsPrimary),Contacts.ContactType.Name",
        .PageNumber = -1,
        .PageSize = -1
    }
        Dim optionsJson = Newtonsoft.Json.JsonConvert.SerializeObject(options)
        rmDataResp = api.PostRentManagerData(Of TenantContactInfo)(RestURL, APIToken, s, options)

        ' ReturnDataAsJSON carries the fetched list as JSON text, or an empty string when no list
        ' came back.
        If rmDataResp.ValueList IsNot Nothing Then
            rmDataResp.ReturnDataAsJSON = Newtonsoft.Json.JsonConvert.SerializeObject(rmDataResp.ValueList)
        Else
            rmDataResp.ReturnDataAsJSON = String.Empty
        End If
        Return rmDataResp

    End Function

    ''' <summary>
    ''' Typed shape for the search results: the tenant fields plus the embedded contacts, each with
    ''' its type name and addresses.
    ''' </summary>
    Private Class TenantContactInfo
        Inherits TenantInfo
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
