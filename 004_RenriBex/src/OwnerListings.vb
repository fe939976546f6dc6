' Loads property owners from the Rent Manager REST API and writes each returned JSON owner into a
' DataTable row, with two listing variants built on RentManagerOwnerListing. Each class overrides
' three hooks: GetRecipientsForListing fetches the data, AddCustomColumns adds the class's extra
' columns, and PushRecipientsToDataTable fills the rows. The connection settings and filter lists
' come from the base class and are shared by all three. OwnerContactListing POSTs a search that
' embeds each owner's contact and can filter by contact type, while OwnerListing GETs plain owner
' records. The columns from AddCustomColumns must exist before PushRecipientsToDataTable writes
' them, because the DataRow indexer throws on an unknown column name.
Imports Newtonsoft.Json.Linq

Public Class OwnerContactListing
    Inherits RentManagerOwnerListing

    ''' <summary>
    ''' Contact type to keep. A value of -1 turns contact-type filtering off, so any embedded
    ''' contact is used.
    ''' </summary>
    Private ReadOnly _contactTypeID As Integer

    Public Sub New(RestURL As String, APIToken As String, OwnerIDs As List(Of Owners), OwnerStatusList As List(Of OwnerStatuses), AddressTypeID As Integer, ContactTypeID As Integer, UseContactAddress As Boolean, ContactEnvelopOption As ContactEnvelopOption)
        MyBase.New(RestURL, APIToken, OwnerIDs, OwnerStatusList, AddressTypeID, UseContactAddress, ContactEnvelopOption)
        _contactTypeID = ContactTypeID
    End Sub

    ''' <summary>
    ''' First decides whether the embedded contact counts, setting ly to Nothing when it doesn't. If
    ''' the factory returns an addon for the type, the contact must have a true Boolean under the
    ''' addon's RentManagerKey. Otherwise the contact's ContactTypeID must match as text. For
    ''' example, a filter of 3 against ContactTypeID 5 drops the contact.
    ''' </summary>
    Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable, joRecipient As JObject)
        Dim ly = joRecipient("Contact")
        If _contactTypeID <> -1 AndAlso ly IsNot Nothing Then
            Dim contactType = ContactTypeAddonFactory.GetContactTypeAddon(_contactTypeID)
            If contactType IsNot Nothing Then
                If ly(contactType.RentManagerKey) Is Nothing OrElse Not ly(contactType.RentManagerKey).Value(Of Boolean)() Then
                    ly = Nothing
                End If
            ElseIf ly("ContactTypeID") Is Nothing OrElse Not (ly("ContactTypeID").ToString() = _contactTypeID.ToString()) Then
                ly = Nothing
            End If
        End If

        ' Owner names are read as "Last, First". "Smith, Jane" gives last name Smith and first
        ' name Jane, and any further comma parts are ignored. A name with no comma, such as "Acme
        ' LLC", goes entirely into the last name.
        Dim owner = joRecipient("Name")?.ToString()
        Dim contactOwnerFirstName = String.Empty
        Dim contactOwnerLastName = String.Empty

        If Not String.IsNullOrEmpty(owner) Then
            Dim nameParts = owner.Split(","c, StringSplitOptions.TrimEntries)
            If nameParts.Length >= 2 Then
                contactOwnerLastName = nameParts(0).Trim()
                contactOwnerFirstName = nameParts(1).Trim()
            Else
                contactOwnerLastName = owner.Trim()
            End If
        End If

        ' In AddressSeparate mode exactly one row is written per owner, even when the contact was
        ' dropped, and its contact fields are then left blank or False. The address comes from the
        ' owner alone. ContactID is fixed at -1, and ContactTypeID records the configured filter
        ' rather than the contact's own value.
        If Me.ContactEnvelopOption = ContactEnvelopOption.AddressSeparate Then
            Dim ja = GetAddressByAddressType(Nothing, joRecipient)

            Dim ContactFirstName = String.Empty
            Dim ContactLastName = String.Empty
            Dim ContactType = String.Empty
            Dim ContactIsOnStatement = False
            Dim ContactIsPrimary = False
            Dim contactIsActive = False

            If ly IsNot Nothing Then
                ContactFirstName = If(ly("FirstName")?.ToString(), String.Empty)
                ContactLastName = If(ly("LastName")?.ToString(), String.Empty)
                ContactType = If(ly("ContactType")?("Name")?.ToString(), String.Empty)
                ContactIsOnStatement = If(ly("IsShowOnBill") Is Nothing, False, ly("IsShowOnBill").Value(Of Boolean)())
                ContactIsPrimary = If(ly("IsPrimary") Is Nothing, False, ly("IsPrimary").Value(Of Boolean)())
                contactIsActive = If(ly("IsActive") Is Nothing, False, ly("IsActive").Value(Of Boolean)())
            End If

            CreateRow(dt, joRecipient, Firstname:=ContactFirstName, LastName:=ContactLastName, jtAddress:=ja, ContactID:=-1, ContactTypeID:=_contactTypeID, ContactType:=ContactType, ContactOwnerFirstName:=contactOwnerFirstName, ContactOwnerLastName:=contactOwnerLastName,
                      ContactIsOnStatement:=ContactIsOnStatement, ContactIsPrimary:=ContactIsPrimary, ContactIsActive:=contactIsActive)
            Return
        End If

        ' In every other mode a row is written only when a contact survived the filter, so
        ' filtered-out owners vanish from the table. The contact object is passed along with the
        ' owner for the address lookup. Missing IDs become -1 and missing flags become False.
        If ly IsNot Nothing Then
            Dim ja = GetAddressByAddressType(CType(ly, JObject), joRecipient)
            CreateRow(dt, joRecipient, If(ly("FirstName")?.ToString(), String.Empty), If(ly("LastName")?.ToString(), String.Empty), ja,
                      If(ly("ContactID") Is Nothing, -1, ly("ContactID").Value(Of Integer)()),
                      If(ly("ContactTypeID") Is Nothing, -1, ly("ContactTypeID").Value(Of Integer)()),
                      If(ly("ContactType")?("Name")?.ToString(), String.Empty),
                      contactOwnerFirstName, contactOwnerLastName,
                      If(ly("IsShowOnBill") Is Nothing, False, ly("IsShowOnBill").Value(Of Boolean)()),
                      If(ly("IsPrimary") Is Nothing, False, ly("IsPrimary").Value(Of Boolean)()),
                      If(ly("IsActive") Is Nothing, False, ly("IsActive").Value(Of Boolean)()))
        End If
    End Sub

    ''' <summary>
    ''' The row's Owner column holds the contact's formatted name, while ContactOwner holds the
    ''' owner's parsed name. Every contact column written here must first be added by
    ''' AddCustomColumns.
    ''' </summary>
    Private Sub CreateRow(ByRef dt As DataTable, joRecipient As JObject, firstName As String, lastName As String, jtAddress As JToken, ContactID As Integer, contactTypeID As Integer, ContactType As String, ContactOwnerFirstName As String, ContactOwnerLastName As String, ContactIsOnStatement As Boolean, ContactIsPrimary As Boolean, contactIsActive As Boolean)

        Dim drOwner = dt.NewRow()
        drOwner("FirstName") = firstName
        drOwner("LastName") = lastName
        drOwner("Owner") = FullNameFormatter.Default(firstName, lastName)

        PopulateCommonRecipientColumns(drOwner, joRecipient, jtAddress)

        drOwner("ContactID") = ContactID
        drOwner("ContactTypeID") = contactTypeID
        drOwner("ContactType") = ContactType
        drOwner("ContactOwner") = FullNameFormatter.Default(ContactOwnerFirstName, ContactOwnerLastName)
        drOwner("ContactIsOnStatement") = ContactIsOnStatement
        drOwner("ContactIsPrimary") = ContactIsPrimary
        drOwner("ContactIsActive") = contactIsActive

        dt.Rows.Add(drOwner)
    End Sub

    ''' <summary>
    ''' Adds the seven columns that CreateRow fills. Any name or type change here must also be made
    ''' in CreateRow.
    ''' </summary>
    Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
        dt.Columns.Add("ContactID", Type.GetType("System.Int32"))
        dt.Columns.Add("ContactTypeID", Type.GetType("System.Int32"))
        dt.Columns.Add("ContactType", Type.GetType("System.String"))
        dt.Columns.Add("ContactOwner", Type.GetType("System.String"))
        dt.Columns.Add("ContactIsOnStatement", Type.GetType("System.Boolean"))
        dt.Columns.Add("ContactIsPrimary", Type.GetType("System.Boolean"))
        dt.Columns.Add("ContactIsActive", Type.GetType("System.Boolean"))
    End Sub

    Protected Overrides Function GetRecipientsForListing() As PFDataResponse
        Return GetOwnerRecipientsForOwnersAndStatuses()
    End Function

#Region "REST API Calls"


    ''' <summary>
    ''' Typed response model for PostRentManagerData. It extends the base OwnerInfo with nested
    ''' Contact and ContactType shapes that mirror the requested fields.
    ''' </summary>
    Private Class OwnerContactInfo
        Inherits RentManagerOwnerListing.OwnerInfo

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

    ''' <summary>
    ''' Filters are joined with semicolons, and the trailing semicolon is trimmed. With both lists
    ''' set the result is "OwnerID,in,(ids);Status,in,(statuses)". With both lists empty the filter
    ''' is an empty string, so no owner restriction is applied.
    ''' </summary>
    Function GetOwnerRecipientsForOwnersAndStatuses() As PFDataResponse
        Dim api As New RentManagerAPIHelper
        Dim response As New PFDataResponse(Of OwnerContactInfo)
        Dim resource As String
        Dim filters = String.Empty

        If OwnerIDs.Count > 0 Then
            filters &= $"OwnerID,in,({Owners.ConvertOwnerListToString(OwnerIDs)});"
        End If
        If OwnerStatusList.Count > 0 Then
            filters &= $"Status,in,({OwnerStatuses.ConvertOwnerStatusListToString(OwnerStatusList)});"
        End If
        filters = filters.TrimEnd(";")

        ' UseContactAddress moves the address embed and fields from the owner to the contact. When
        ' it is True, Embeds becomes "Balance,Contact,Contact.Addresses,Contact.ContactType" and
        ' the fields read Contact.Addresses.Street and similar paths.
        Dim rmContactEmbed = If(Me.UseContactAddress, "Contact.", String.Empty)

        Dim options As New RentManagerAPIHelper.GetOptionsModel With {
            .Embeds = $"Balance,Contact,{rmContactEmbed}Addresses,Contact.ContactType",
            .Fields = $"OwnerID,Name,Status,Balance,{rmContactEmbed}Addresses.AddressTypeID,{rmContactEmbed}Addresses.Street,{rmContactEmbed}Addresses.City,{rmContactEmbed}Addresses.State,{rmContactEmbed}Addresses.PostalCode,{rmContactEmbed}Addresses.IsPrimary,Contact(ContactID,ContactTypeID,FirstName,LastName,Email,ParentID,IsShowOnBill,IsActive,IsPrimary,Addresses),Contact.ContactType.Name",
            .FilterExpression = filters
        }

        resource = $"/Owners/Search"
        ' The search is sent as a POST carrying the options model, and the API's result replaces
        ' the empty response created above.
        response = api.PostRentManagerData(Of OwnerContactInfo)(Me.RestURL, Me.APIToken, resource, options)

        Return response
    End Function

#End Region

End Class
''' <summary>
''' Owner-only listing with no contact data. It always builds the base with UseContactAddress False
''' and the Separate envelope option.
''' </summary>
Public Class OwnerListing
    Inherits RentManagerOwnerListing

    Public Sub New(RestURL As String, APIToken As String, OwnerIDs As List(Of Owners), OwnerStatusList As List(Of OwnerStatuses), AddressTypeID As Integer)
        MyBase.New(RestURL, APIToken, OwnerIDs, OwnerStatusList, AddressTypeID, False, ContactEnvelopOption.Separate)
    End Sub

    ''' <summary>
    ''' Writes exactly one row per owner. It parses "Last, First" the same way as the contact
    ''' listing, but here the Owner column keeps the raw Name string instead of a formatted name.
    ''' </summary>
    Protected Overrides Sub PushRecipientsToDataTable(ByRef dt As DataTable, joRecipient As JObject)
        Dim drOwner = dt.NewRow()
        ' Passing Nothing as the contact means the address lookup is given only the owner record.
        Dim ja = GetAddressByAddressType(Nothing, joRecipient)

        Dim owner = joRecipient("Name")?.ToString()
        Dim firstName = String.Empty
        Dim lastName = String.Empty

        If Not String.IsNullOrEmpty(owner) Then
            Dim nameParts = owner.Split(","c, StringSplitOptions.TrimEntries)
            If nameParts.Length >= 2 Then
                lastName = nameParts(0).Trim()
                firstName = nameParts(1).Trim()
            Else
                lastName = owner.Trim()
            End If
        End If
        drOwner("FirstName") = firstName
        drOwner("LastName") = lastName
        drOwner("Owner") = owner

        ' Name and DisplayName are both filled from the owner's Name token. The JSON tokens are
        ' assigned directly to the row, so they rely on the table columns accepting those values.
        drOwner("Name") = joRecipient("Name")
        drOwner("DisplayName") = joRecipient("Name")
        drOwner("Status") = joRecipient("Status")
        drOwner("Balance") = joRecipient("Balance")
        drOwner("PaymentMethod") = joRecipient("DefaultPayMethod")

        PopulateCommonRecipientColumns(drOwner, joRecipient, ja)

        dt.Rows.Add(drOwner)

    End Sub

    ''' <summary>
    ''' Deliberately adds no columns. Every column written in PushRecipientsToDataTable must
    ''' therefore already exist in the table.
    ''' </summary>
    Protected Overrides Sub AddCustomColumns(ByRef dt As DataTable)
    End Sub

    Protected Overrides Function GetRecipientsForListing() As PFDataResponse
        Return GetOwnerRecipientsForOwnersAndStatuses()
    End Function

#Region "REST API Calls"

    ''' <summary>
    ''' Builds a query-string GET instead of a POST. With filters the resource looks like
    ''' "/Owners?filters=OwnerID,in,(1,2)&amp;embeds=Addresses,Balance&amp;fields=...". Without
    ''' filters it becomes "/Owners?embeds=...&amp;fields=...", so the query always starts with "?".
    ''' </summary>
    Function GetOwnerRecipientsForOwnersAndStatuses() As PFDataResponse
        Dim api As New RentManagerAPIHelper
        Dim response As New PFDataResponse(Of RentManagerOwnerListing.OwnerInfo)
        Dim resource As String
        Dim embeds As String = String.Empty
        Dim fields As String = String.Empty
        Dim filters As String
        Dim ownerFilters = String.Empty
        Dim ownerStatusFilters = String.Empty

        If OwnerIDs.Count > 0 Then
            ownerFilters = $"OwnerID,in,({Owners.ConvertOwnerListToString(OwnerIDs)});"
        End If
        If OwnerStatusList.Count > 0 Then
            ownerStatusFilters = $"Status,in,({OwnerStatuses.ConvertOwnerStatusListToString(OwnerStatusList)});"
        End If
        ' Concatenating the two parts and trimming the final semicolon produces the same filter
        ' string as the contact listing, or an empty one when both lists are empty.
        filters = $"{ownerFilters}{ownerStatusFilters}".TrimEnd(";")

        embeds = "Addresses,Balance"
        fields = "OwnerID,Balance,Contact,DisplayName,Name,Status,DefaultPayMethod,Addresses(AddressTypeID,Street,City,State,PostalCode,IsPrimary)"

        resource = $"/Owners"
        If Not String.IsNullOrEmpty(filters) Then
            resource &= $"?filters={filters}"
            resource &= $"&embeds={embeds}"
            resource &= $"&fields={fields}"
        Else
            resource &= "?"
            resource &= $"embeds={embeds}"
            resource &= $"&fields={fields}"
        End If

        response = api.GetRentManagerData(Of RentManagerOwnerListing.OwnerInfo)(Me.RestURL, Me.APIToken, resource)

        Return response
    End Function

#End Region

End Class
