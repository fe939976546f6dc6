' Models a Rent Manager contact and wraps the API calls that search, create and edit contacts and
' read their user-defined values. GetContacts turns a GetContactsFilterParms into a filter
' expression, a field list and an embed list, then posts them to the Contacts search endpoint.
' GetUserDefinedValues builds a query URL with a {0} placeholder and fills it once per chunk of
' IDs, merging the results from each chunk. Create and EditContact serialize the whole instance as
' JSON and post it, adding embeds only for lists that hold items.
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Microsoft.Extensions.Logging
Public Class Contact
    ''' <summary>
    ''' Options for GetContacts. Each Include flag adds both a field specification and an embed for
    ''' that related data, and a list that is Nothing or empty adds no filter clause.
    ''' </summary>
    Public Class GetContactsFilterParms
        Public Property IncludePhoneNumbers As Boolean
        Public Property IncludeAddresses As Boolean
        Public Property IncludeContactType As Boolean
        Public Property IncludeUserDefinedValues As Boolean
        Public Property IncludeTenant As Boolean
        Public Property IncludeProspect As Boolean
        Public Property IncludeOwner As Boolean
        Public Property IncludeVendor As Boolean
        Public Property ContactIDs As List(Of Integer)
        Public Property ParentIDs As List(Of Integer)
        Public Property ParentTypes As List(Of RentManagerAPIHelper.EntityType)
        Public Property ContactTypes As List(Of ContactType)
        Public Property UserDefinedFieldIDs As List(Of Integer)
        ''' <summary>
        ''' Nullable, so Nothing leaves out the IsActive clause entirely, while False filters for
        ''' inactive contacts.
        ''' </summary>
        Public Property IsActive As Boolean?
        Public Property OnlyContactsWithEmails As Boolean
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Options for GetUserDefinedValues. ContactIDs and TenantIDs are mutually exclusive, and only
    ''' those two lists drive how many requests are sent.
    ''' </summary>
    Public Class GetUserDefinedValuesParms
        Public Property ContactIDs As List(Of Integer)
        Public Property TenantIDs As List(Of Integer)
        Public Property UserDefinedFieldIDs As List(Of Integer)
        Public Property IncludeContactInfo As Boolean
        Public Sub New()
        End Sub
    End Class
    Public Const PermissionsReceivesPaymentSummary As String = "Receives Payment Summary"
    Public Const PermissionsMailFuzeDecisionMaker As String = "MailFuze Decision Maker"
    Public Const PermissionsReceivesUnpaidInvoices As String = "Receives Unpaid Invoices"
    Public Const PermissionsReceivesBatchBillingSummary As String = "Receives Batch Billing Summary"
    Public Property ContactID As Integer
    Public Property ContactTypeID As Integer
    Public Property FirstName As String
    Public Property MiddleName As String
    Public Property LastName As String
    Public Property Email As String
    Public Property IsActive As Boolean
    Public Property IsPrimary As Boolean
    Public Property DateOfBirth As Nullable(Of Date)
    Public Property ParentID As Integer
    Public Property ParentType As String
    Public Property PhoneNumbers As List(Of PhoneNumber)
    Public Property Addresses As List(Of Address)
    Public Property ContactType As ContactType
    Public Property UserDefinedValues As List(Of UserDefinedFields.UserDefinedValue)
    Public Property Tenant As Tenants
    Public Property Prospect As Prospects
    Public Property Vendor As Vendor
    Public Property Owner As Owners
    ''' <summary>
    ''' Starts the lists and ContactType as empty instances, so Create can call Count on the lists
    ''' without a Nothing check.
    ''' </summary>
    Public Sub New()
        Me.PhoneNumbers = New List(Of PhoneNumber)
        Me.Addresses = New List(Of Address)
        Me.ContactType = New ContactType
        Me.UserDefinedValues = New List(Of UserDefinedFields.UserDefinedValue)
    End Sub
    ''' <summary>
    ''' Filter must not be Nothing. Clauses are joined in a fixed order and the last ";" is trimmed.
    ''' For example, ContactIDs {5,7} with IsActive True gives
    ''' "ContactID,in,(5,7);IsActive,eq,True".
    ''' </summary>
    Public Function GetContacts(RestURL As String, APIToken As String, Filter As GetContactsFilterParms) As PFDataResponse(Of Contact)
        Dim rmapi As New RenriBex.RentManagerAPIHelper
        Dim sEndPoint As String
        Dim isIDFilter As String = String.Empty
        Dim isParentTypeFilter As String = String.Empty
        Dim isContactTypeFilter As String = String.Empty
        Dim isURLFilter As String = String.Empty
        Dim isActiveFilter As String = String.Empty
        Dim isContactHasEmail As String = String.Empty

        If Filter.ParentTypes IsNot Nothing AndAlso Filter.ParentTypes.Count > 0 Then
            ' Enum values are sent as their integer codes, not their names.
            isParentTypeFilter = String.Format("ParentType,in,({0});", String.Join(",", Filter.ParentTypes.Select(Function(x) Convert.ToInt32(x).ToString).ToArray))
        End If
        If Filter.ContactIDs IsNot Nothing AndAlso Filter.ContactIDs.Count > 0 Then
            isIDFilter = String.Format("ContactID,in,({0});", String.Join(",", Filter.ContactIDs.Select(Function(x) x.ToString).ToArray))
        End If
        If Filter.ParentIDs IsNot Nothing AndAlso Filter.ParentIDs.Count > 0 Then
            ' Despite its variable name, this clause filters on ParentID.
            isContactTypeFilter = "ParentID,in,(" & String.Join(",", Filter.ParentIDs.Select(Function(x) x.ToString).ToArray) & ");"
        End If
        If Filter.UserDefinedFieldIDs IsNot Nothing AndAlso Filter.UserDefinedFieldIDs.Count > 0 Then
            isURLFilter = "UserDefinedValues.UserDefinedFieldID,in,(" & String.Join(",", Filter.UserDefinedFieldIDs.Select(Function(x) x.ToString).ToArray) & ");"
        End If
        If Filter.ContactTypes IsNot Nothing AndAlso Filter.ContactTypes.Count > 0 Then
            ' Only ContactTypeID is read from each ContactType in the list.
            isContactHasEmail = "ContactTypeID,in,(" & String.Join(",", Filter.ContactTypes.Select(Function(x) x.ContactTypeID.ToString).ToArray) & ");"
        End If
        If Not IsNothing(Filter.IsActive) Then
            isActiveFilter = "IsActive,eq," & Filter.IsActive.ToString & ";"
        End If
        If Filter.OnlyContactsWithEmails Then
            ' Appended to the IsActive text, so it works whether or not IsActive was set. "ct,@"
            ' keeps contacts whose Email contains "@".
            isActiveFilter += "Email,ct,@;"
        End If
        Dim FilterCriteria As String = (isParentTypeFilter + isIDFilter + isContactTypeFilter + isURLFilter + isContactHasEmail + isActiveFilter).TrimEnd(";")
        ' The base fields are always requested. Each included section ends with a comma, so the
        ' final TrimEnd removes only the last separator.
        Dim Fields As String = ("ContactID,ContactType,ContactTypeID,Email,FirstName,IsPrimary,IsActive,LastName,ParentID,ParentType,DateOfBirth," _
                            + If(Filter.IncludeTenant, "Tenant(TenantID,Name,FirstName,LastName,IsCompany,Status),", String.Empty) _
                            + If(Filter.IncludeProspect, "Prospect(ProspectID,Name,FirstName,LastName,IsCompany,ProspectStatus),", String.Empty) _
                            + If(Filter.IncludeVendor, "Vendor(VendorID,Name,IsActive),", String.Empty) _
                            + If(Filter.IncludeOwner, "Owner(OwnerID,Name,DisplayName,Status),", String.Empty) _
                            + If(Filter.IncludeAddresses, "Addresses(AddressID,AddressTypeID,Address,Street,City,State,PostalCode,IsPrimary,ParentID,ParentType),", String.Empty) _
                            + If(Filter.IncludePhoneNumbers, "PhoneNumbers(PhoneNumberID,PhoneNumberTypeID,PhoneNumber,Extension,StrippedPhoneNumber,IsPrimary,IsTextReady,ParentID,ParentType)" _
                                        + ",PhoneNumbers.PhoneNumberType.PhoneNumberTypeID,PhoneNumbers.PhoneNumberType.Name" _
                                        + ",PhoneNumbers.PhoneNumberType.Description,PhoneNumbers.PhoneNumberType.SortOrder,", String.Empty) _
                            + If(Filter.IncludeUserDefinedValues, "UserDefinedValues(UserDefinedValueID,UserDefinedFieldID,ParentID,Name,Value),", String.Empty) _
                            + If(Filter.IncludeContactType, "ContactType(ContactTypeID,Name,Description,ParentType),", String.Empty)).TrimEnd(",")
        ' Every Include flag here matches a section in Fields; related data needs both its field
        ' list and its embed to come back populated.
        Dim Embeds As String = (If(Filter.IncludeTenant, "Tenant,", String.Empty) _
                            + If(Filter.IncludeProspect, "Prospect,", String.Empty) _
                            + If(Filter.IncludeVendor, "Vendor,", String.Empty) _
                            + If(Filter.IncludeOwner, "Owner,", String.Empty) _
                            + If(Filter.IncludeAddresses, "Addresses,", String.Empty) _
                            + If(Filter.IncludeContactType, "ContactType,", String.Empty) _
                            + If(Filter.IncludeUserDefinedValues, "UserDefinedValues,", String.Empty) _
                            + If(Filter.IncludePhoneNumbers, "PhoneNumbers,PhoneNumbers.PhoneNumberType,", String.Empty)).TrimEnd(",")

        sEndPoint = "/Contacts/Search"
        Dim aoFilterValues As New RentManagerAPIHelper.GetOptionsModel() With {
                                            .Embeds = Embeds,
                                            .FilterExpression = FilterCriteria,
                                            .Fields = Fields,
                                            .PageNumber = -1,
                                            .PageSize = -1
                                            }
        ' Results come from a POST to the search endpoint, with the filters in the request body
        ' rather than the URL.
        GetContacts = rmapi.PostRentManagerData(Of Contact)(RestURL, APIToken, sEndPoint, aoFilterValues)
    End Function
    ''' <summary>
    ''' Returns the new, empty response without calling the API when neither ContactIDs nor
    ''' TenantIDs has entries, even if UserDefinedFieldIDs is set.
    ''' </summary>
    Public Function GetUserDefinedValues(RestURL As String, APIToken As String, Filter As GetUserDefinedValuesParms) As PFDataResponse
        Dim rmapi As New RenriBex.RentManagerAPIHelper
        Dim rmapistr As String
        Dim ReturnValue As New PFDataResponse(Of UserDefinedFields.UserDefinedValue)
        Dim ResultDT As New DataTable
        Dim isFilterIDs As String = String.Empty
        Dim isIDFilter As String = String.Empty
        Dim isURLFilter As String = String.Empty
        Dim isTypeFilter As String = String.Empty

        ' Both ID lists end up in the single {0} placeholder, so allowing both would make the
        ' request ambiguous.
        If Filter.TenantIDs IsNot Nothing AndAlso
            Filter.TenantIDs.Any AndAlso
            Filter.ContactIDs IsNot Nothing AndAlso
            Filter.ContactIDs.Any Then
            Throw New ArgumentException("You cannot filter UDFs on both Tenants and Contacts in the same request.", "Filter")
        End If

        Dim isFilterList As New List(Of Integer)
        If Filter.ContactIDs IsNot Nothing AndAlso Filter.ContactIDs.Count > 0 Then
            ' Keeps a {0} placeholder that String.Format fills later with one chunk of IDs.
            isIDFilter = "ParentID,in,({0});"
            isFilterList = Filter.ContactIDs
        End If

        If Filter.UserDefinedFieldIDs IsNot Nothing AndAlso Filter.UserDefinedFieldIDs.Count > 0 Then
            isURLFilter = "UserDefinedFieldID,in,(" & String.Join(",", Filter.UserDefinedFieldIDs.Select(Function(x) x.ToString).ToArray) & ");"
        End If

        If Filter.TenantIDs IsNot Nothing AndAlso Filter.TenantIDs.Count > 0 Then
            ' Tenant IDs are matched against the parent of the value's Contact, not against the
            ' value's own ParentID.
            isTypeFilter = "Contact.ParentID,in,({0});"
            isFilterList = Filter.TenantIDs
        End If

        isFilterIDs = (isIDFilter + isTypeFilter + isURLFilter).TrimEnd(";")
        If isFilterIDs.Length > 0 Then
            isFilterIDs = "&filters=" + isFilterIDs
        End If

        ' The Contact(...) field set is always requested. IncludeContactInfo adds a second Contact
        ' specification and the Contact embed.
        Dim isFields As String = ("?fields=UserDefinedFieldID,UserDefinedValueID,ParentID,Name,Value,Contact(ContactID,FirstName,LastName,IsPrimary,ParentID,ParentType)," _
                            + If(Filter.IncludeContactInfo, "Contact(ContactID,FirstName,LastName,ParentID),", String.Empty)).TrimEnd(",")
        Dim isEmbeds As String = String.Empty
        isEmbeds = (If(Filter.IncludeContactInfo, "Contact,", String.Empty)).TrimEnd(",")
        If isEmbeds.Length > 0 Then
            isEmbeds = "&embeds=" + isEmbeds
        End If

        rmapistr = "/Contacts/UserDefinedValues" + isFields + isFilterIDs + isEmbeds
        ' The room left for IDs is 90% of what remains under 2048 characters, rounded up. For
        ' example, a 300-character path leaves 1748, and 1748 × 0.9 = 1573.2, which rounds up to
        ' 1574.
        Dim limit = 2048 - rmapistr.Length
        limit = CInt(Math.Ceiling((limit * 0.9)))
        ' This check runs before any ID list is examined, so a long field list can throw even when
        ' no IDs were given.
        If limit < 10 Then
            Throw New ArgumentException("The request is already too long and will not allow filtering on tenant or contact entity.")
        End If

        Dim _allValues As New List(Of UserDefinedFields.UserDefinedValue)
        If isFilterList IsNot Nothing AndAlso isFilterList.Any Then
            ' The extension Join yields each chunk of IDs as a string, and each chunk is
            ' substituted into the placeholder to make one request.
            For Each idSubset In isFilterList.Join(limit, ",")
                Dim iStr As String = String.Format(rmapistr, idSubset)
                ReturnValue = rmapi.GetRentManagerData(Of UserDefinedFields.UserDefinedValue)(RestURL, APIToken, iStr)
                ' Stops at the first failing chunk. The method then returns that failed response,
                ' and values gathered from earlier chunks are not attached.
                If ReturnValue.ReturnCode <> 0 Then
                    Exit For
                End If
                If ReturnValue.ValueList IsNot Nothing Then _allValues.AddRange(ReturnValue.ValueList)
            Next
            ' The Count is used as a condition, so any nonzero count counts as true. When every
            ' chunk returns nothing, the last chunk's response is returned unchanged.
            If ReturnValue.ReturnCode = 0 AndAlso _allValues.Count Then
                ReturnValue.ValueList = _allValues
                ' Keeps the JSON text consistent with the merged list instead of holding only the
                ' last chunk's data.
                ReturnValue.ReturnDataAsJSON = JsonConvert.SerializeObject(_allValues)
            End If
        End If

        Return ReturnValue
    End Function
    Public Function Create(RestURL As String,
                           APIToken As String
            ) As PFDataResponse
        Dim rmapi As New RenriBex.RentManagerAPIHelper
        Dim ReturnValue As New PFDataResponse
        Dim rmapistr As String = "/Contacts"
        Dim Params As String
        ' Unspecified zone handling serializes DateOfBirth without converting it between local
        ' time and UTC.
        Dim settings As New JsonSerializerSettings With {
            .DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        }
        ' Calls Count directly, so both lists must not be Nothing; the constructor sets them up.
        ' With both lists filled, the path becomes
        ' "/Contacts?embeds=UserDefinedValues,PhoneNumbers".
        If Me.UserDefinedValues.Count + Me.PhoneNumbers.Count > 0 Then
            rmapistr += "?embeds="
            If Me.UserDefinedValues.Count > 0 Then rmapistr += "UserDefinedValues,"
            If Me.PhoneNumbers.Count > 0 Then rmapistr += "PhoneNumbers,"
        End If
        rmapistr = rmapistr.TrimEnd(",")
        ' Serializes the whole instance, including any related objects, as the request body.
        Params = JsonConvert.SerializeObject(Me, settings)
        Dim rmapiResult As RMAPIResponse = rmapi.PostRentManagerData(RestURL,
                                                           APIToken,
                                                           rmapistr,
                                                           Params,
                                                           Nothing)
        ' Outcome is taken from the API result through ProcessRMAPIError. The response carries no
        ' contact data back.
        ReturnValue.ProcessRMAPIError(rmapiResult, False)
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Uses the same POST to /Contacts as Create but adds a fields parameter. FieldsToSave is
    ''' inserted into the URL exactly as given, so it must already be a valid, comma-separated field
    ''' list.
    ''' </summary>
    Public Function EditContact(RestURL As String,
                                APIToken As String,
                                FieldsToSave As String
            ) As PFDataResponse
        Dim ReturnValue As New PFDataResponse
        Dim rmapiResult As RMAPIResponse
        Dim rmapi As New RentManagerAPIHelper
        Dim Params As String
        Dim endPoint As String
        Dim settings As New JsonSerializerSettings With {
            .DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
        }
        ' Unlike Create, this checks for Nothing, so a contact whose lists were cleared to Nothing
        ' can still be saved.
        Dim sEmbeds As String = ((If(Me.UserDefinedValues IsNot Nothing AndAlso Me.UserDefinedValues.Count > 0, "UserDefinedValues,", String.Empty) +
                            If(Me.PhoneNumbers IsNot Nothing AndAlso Me.PhoneNumbers.Count > 0, "PhoneNumbers,", String.Empty)).TrimEnd(",")
        )
        Params = JsonConvert.SerializeObject(Me, settings)
        ' For example, FieldsToSave "ContactID,Email" with phone numbers present gives
        ' "/Contacts?fields=ContactID,Email&embeds=PhoneNumbers".
        endPoint = $"/Contacts?fields={FieldsToSave}{If(sEmbeds.Length > 0, "&embeds=" + sEmbeds, String.Empty)}"

        rmapiResult = rmapi.PostRentManagerData(RestURL,
                                                 APIToken,
                                                 endPoint,
                                                 Params,
                                                 Nothing)
        ReturnValue.ProcessRMAPIError(rmapiResult, False)
        Return ReturnValue
    End Function
End Class
