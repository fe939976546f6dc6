' Wraps property lookups against a remote REST API. Each method builds a URL or a search options
' object, calls RentManagerAPIHelper through GET or POST, and reshapes the reply into a DataTable,
' a typed list inside PFDataResponse, or raw JSON. The older methods parse the raw body with
' Json.NET JObject/JArray, while the newer ones let the helper deserialize into Properties or into
' the private DTO classes near the end. Filter strings share one syntax of field,operator,value
' terms joined by semicolons, with any trailing separator trimmed before sending. The address
' searches either send one combined query or run one query per address part in parallel, tagging
' each reply with the part it searched.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Public Class Properties

    ''' <summary>
    ''' Besides holding shared helper methods, this class is the item type that
    ''' PostRentManagerData(Of Properties) deserializes search results into, so these property names
    ''' must match the API's field names.
    ''' </summary>
    Public Property PropertyID As Integer

    Public Property ShortName As String
    Public Property Name As String
    Public Property Email As String
    Public Property IsActive As Boolean
    ''' <summary>
    ''' Only populated when the request asked for the Addresses field and embed, as GetProperties
    ''' with IncludeAddresses does; otherwise it stays Nothing.
    ''' </summary>
    Public Property Addresses As List(Of Address)

    ''' <summary>
    ''' Returns a PFDataResponse whose ReturnDataAsDataTable holds one row joining the lease to its
    ''' property and unit. On a non-zero ReturnCode or an empty body, ReturnDataAsDataTable is never
    ''' assigned, so callers must check ReturnCode before reading it.
    ''' </summary>
    Public Function GetPropertyAndUnitForLease(ByVal RestURL As String, APIToken As String, LeaseID As Integer) As PFDataResponse
        'use this to get the property ID for a lease ID
        Dim APIDataObject As New RentManagerAPIHelper
        Dim APIURL As String
        Dim RTNData As RMAPIResponse
        Dim PFRTNData As New PFDataResponse
        Dim RTNTable As New DataTable
        Dim DataRow As DataRow

        ' The embeds make the lease reply carry nested Property and Unit objects, which is what
        ' lets one call yield both IDs and names. For example, lease 42 requests
        ' "/Leases/42?embeds=Property,Unit".
        APIURL = "/Leases/" & LeaseID.ToString & "?embeds=Property,Unit"
        RTNData = APIDataObject.GetRentManagerData(RestURL, APIToken, APIURL)
        PFRTNData.ProcessRMAPIError(RTNData, False)
        RTNTable.Columns.Add("LeaseID", Type.GetType("System.Int32"))
        RTNTable.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        RTNTable.Columns.Add("UnitID", Type.GetType("System.Int32"))
        RTNTable.Columns.Add("PropertyShortName", Type.GetType("System.String"))
        RTNTable.Columns.Add("UnitName", Type.GetType("System.String"))

        If PFRTNData.ReturnCode = 0 And Not String.IsNullOrEmpty(RTNData.ReturnData) Then
            Dim LeaseDetails = JObject.Parse(RTNData.ReturnData)
            Dim PropertyDetails As JObject
            Dim UnitDetails As JObject
            DataRow = RTNTable.NewRow
            DataRow("LeaseID") = LeaseDetails.Item("LeaseID")
            ' Assumes the embed came back. A lease reply without a Property or Unit object gives
            ' Nothing here, and the following Item call would throw.
            PropertyDetails = CType(LeaseDetails.Item("Property"), JObject)
            DataRow("PropertyID") = PropertyDetails.Item("PropertyID")
            DataRow("PropertyShortName") = PropertyDetails.Item("ShortName")
            UnitDetails = CType(LeaseDetails.Item("Unit"), JObject)
            DataRow("UnitID") = UnitDetails.Item("UnitID")
            DataRow("UnitName") = UnitDetails.Item("Name")
            RTNTable.Rows.Add(DataRow)

            PFRTNData.ReturnDataAsDataTable = RTNTable
        End If
        Return PFRTNData
    End Function

    ''' <summary>
    ''' Bracketed because Property is a VB keyword. This is the minimal shape deserialized by
    ''' GetPropertiesForGroupUsingEmbeds and the base of PropertyForGetProperties, so its fields are
    ''' inherited by both private DTOs below.
    ''' </summary>
    Private Class [Property]
        Property PropertyID As Integer
        Property Name As String
        Property ShortName As String
    End Class
    ''' <summary>
    ''' Returns a plain DataTable of properties sorted by short name, or by owner name and then
    ''' short name when GetPrimaryOwner is set. The owner columns exist only when GetPrimaryOwner is
    ''' True, so callers must not read OwnerID or OwnerName otherwise.
    ''' </summary>
    Public Function GetProperties(ByVal RestURL As String, APIToken As String, Optional ActiveOnly As Boolean = True, Optional GetPrimaryOwner As Boolean = False) As DataTable
        Dim APIDataObject As New RentManagerAPIHelper
        Dim APIURL As String
        Dim RTNData As New PFDataResponse(Of PropertyForGetProperties)
        Dim RTNTable As New DataTable
        Dim DataRow As DataRow

        ' With GetPrimaryOwner=True and ActiveOnly=True this yields
        ' "/Properties?fields=Name,PropertyID,ShortName,TaxID,PrimaryOwner.OwnerID,PrimaryOwner.Name&embeds=PrimaryOwner&filters=IsActive,eq,1".
        ' With both False, only the base fields remain.
        APIURL = "/Properties?fields=Name,PropertyID,ShortName,TaxID" & If(GetPrimaryOwner, ",PrimaryOwner.OwnerID,PrimaryOwner.Name&embeds=PrimaryOwner", String.Empty) & If(ActiveOnly = True, "&filters=IsActive,eq,1", String.Empty)
        RTNData = APIDataObject.GetRentManagerData(Of PropertyForGetProperties)(RestURL, APIToken, APIURL)
        If GetPrimaryOwner Then
            RTNTable.Columns.Add("OwnerID", Type.GetType("System.Int32"))
            RTNTable.Columns.Add("OwnerName", Type.GetType("System.String"))
        End If
        RTNTable.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        RTNTable.Columns.Add("ShortName", Type.GetType("System.String"))
        RTNTable.Columns.Add("Name", Type.GetType("System.String"))
        RTNTable.Columns.Add("TaxID", Type.GetType("System.String"))

        ' A missing list gives an empty table that still has every column, so the sort below runs
        ' on zero rows without error.
        If RTNData.ValueList IsNot Nothing Then
            For Each PropertyItem As PropertyForGetProperties In RTNData.ValueList
                DataRow = RTNTable.NewRow
                If GetPrimaryOwner Then
                    If PropertyItem.PrimaryOwner IsNot Nothing Then
                        DataRow("OwnerID") = PropertyItem.PrimaryOwner.OwnerID
                        DataRow("OwnerName") = PropertyItem.PrimaryOwner.Name
                    Else
                        ' A property with no primary owner gets OwnerID -1 and an empty name
                        ' instead of DBNull, so these rows sort first under the owner sort and
                        ' readers can test for -1.
                        DataRow("OwnerID") = -1
                        DataRow("OwnerName") = String.Empty
                    End If
                End If
                DataRow("PropertyID") = PropertyItem.PropertyID
                DataRow("ShortName") = PropertyItem.ShortName
                DataRow("Name") = PropertyItem.Name
                DataRow("TaxID") = PropertyItem.TaxID
                RTNTable.Rows.Add(DataRow)
            Next
        End If
        ' DataView.ToTable copies the rows in the view's sort order, so the returned table itself
        ' is ordered rather than only a view over it.
        Dim DefaultView As New DataView(RTNTable)
        DefaultView.Sort = If(GetPrimaryOwner, "OwnerName, ", String.Empty) & "ShortName "
        RTNTable = DefaultView.ToTable
        Return RTNTable
    End Function

    ''' <summary>
    ''' Filter for the POST-based GetProperties. A Nothing or empty PropertyIDs list means no ID
    ''' filter, so every property is returned.
    ''' </summary>
    Public Class PropertyFilterParams
        Public Property PropertyIDs As List(Of Integer)
        Public Property IncludeAddresses As Boolean
    End Class

    ''' <summary>
    ''' Sends a POST search and returns the helper's typed response unchanged. Addresses come back
    ''' nested in each Properties item only when IncludeAddresses is set.
    ''' </summary>
    Public Function GetProperties(RestURL As String, APIToken As String, Filter As PropertyFilterParams) As PFDataResponse(Of Properties)
        Dim FilterExpression As String = String.Empty
        If Filter.PropertyIDs IsNot Nothing AndAlso Filter.PropertyIDs.Count > 0 Then
            ' For IDs 3 and 7 this builds "PropertyID,in,(3,7);". The trailing semicolon is
            ' removed on the next line so more terms could be appended first.
            FilterExpression = ("PropertyID,in,(" & String.Join(",", Filter.PropertyIDs.Select(Function(x) x.ToString()).ToArray()) & ");")
        End If
        
        Dim filters As String = FilterExpression.TrimEnd(";")
        
        ' Both the Addresses field list and the Addresses embed are needed for nested addresses.
        ' Without IncludeAddresses, the trailing comma is trimmed, leaving
        ' "PropertyID,Name,ShortName,IsActive,Email".
        Dim fields As String = ("PropertyID,Name,ShortName,IsActive,Email," & If(Filter.IncludeAddresses, "Addresses(AddressID,AddressTypeID,Address,Street,City,State,PostalCode,IsPrimary,ParentID,ParentType),", String.Empty)).TrimEnd(",")
        Dim embeds As String = (If(Filter.IncludeAddresses, "Addresses,", String.Empty)).TrimEnd(",")
        
        ' The -1 page values match every other search in this file that uses GetOptionsModel
        ' paging.
        Dim options As New RentManagerAPIHelper.GetOptionsModel With {.Embeds=embeds, .FilterExpression=filters, .Fields=fields, .PageNumber=-1, .PageSize=-1}
        
        Dim APIDataObject As New RentManagerAPIHelper
        Dim response = APIDataObject.PostRentManagerData(Of Properties)(RestURL, APIToken, "/Properties/Search", options)
        
        Return response
    End Function
    ''' <summary>
    ''' Returns a one-row DataTable for a single property, optionally widened with owner, primary
    ''' address and primary phone columns. Each flag controls the requested fields, the embeds and
    ''' the added columns together, so all three must stay in step when a flag is changed.
    ''' </summary>
    Public Function GetProperty(ByVal RestURL As String, APIToken As String, PropertyID As Integer, Optional GetPrimaryOwner As Boolean = False, Optional GetPrimaryAddress As Boolean = False, Optional GetPrimaryPhoneNumber As Boolean = False) As DataTable
        Dim APIDataObject As New RentManagerAPIHelper
        Dim RTNData As New PFDataResponse
        Dim APIURL As String
        Dim RTNData1 As RMAPIResponse
        Dim RTNTable As New DataTable

        Dim Fields As String
        Dim Embeds As String

        ' The fields string is never empty, so the trim below always runs. For example,
        ' GetPrimaryOwner alone gives
        ' "?fields=Name,PropertyID,ShortName,TaxID,Email,PrimaryOwner(OwnerID,Name)" after
        ' trimming.
        Fields = "?fields=Name,PropertyID,ShortName,TaxID,Email," & If(GetPrimaryOwner, "PrimaryOwner(OwnerID,Name),", String.Empty) & If(GetPrimaryAddress, "Addresses(AddressID,AddressTypeID,Address,Street,City,State,PostalCode,IsPrimary),", String.Empty) & If(GetPrimaryPhoneNumber, "PhoneNumbers(PhoneNumberID,PhoneNumberTypeID,PhoneNumber,Extension,StrippedPhoneNumber,IsPrimary),", String.Empty)
        If Fields.Length > 0 Then Fields = Fields.TrimEnd(Char.Parse(","))
        ' The "&embeds=" prefix is only added when at least one flag is set, so with no flags
        ' Embeds stays empty and the URL ends at the fields list. With owner and address set it
        ' becomes "&embeds=PrimaryOwner,Addresses".
        Embeds = If(GetPrimaryOwner Or GetPrimaryAddress Or GetPrimaryPhoneNumber, "&embeds=", String.Empty) & If(GetPrimaryOwner, "PrimaryOwner,", String.Empty) & If(GetPrimaryAddress, "Addresses,", String.Empty) & If(GetPrimaryPhoneNumber, "PhoneNumbers,", String.Empty)
        If Embeds.Length > 0 Then Embeds = Embeds.TrimEnd(Char.Parse(","))

        APIURL = "/Properties/" & PropertyID.ToString & Fields & Embeds
        RTNData1 = APIDataObject.GetRentManagerData(RestURL, APIToken, APIURL)
        RTNData.ProcessRMAPIError(RTNData1, False)

        ' Columns are added before the reply is checked, so a failed call returns an empty table
        ' with the same schema.
        If GetPrimaryOwner Then
            RTNTable.Columns.Add("OwnerID", Type.GetType("System.Int32"))
            RTNTable.Columns.Add("OwnerName", Type.GetType("System.String"))
        End If
        RTNTable.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        RTNTable.Columns.Add("ShortName", Type.GetType("System.String"))
        RTNTable.Columns.Add("Name", Type.GetType("System.String"))
        RTNTable.Columns.Add("TaxID", Type.GetType("System.String"))
        RTNTable.Columns.Add("Email", Type.GetType("System.String"))
        If GetPrimaryAddress Then
            RTNTable.Columns.Add("AddressID", Type.GetType("System.Int32"))
            RTNTable.Columns.Add("AddressTypeID", Type.GetType("System.Int32"))
            RTNTable.Columns.Add("Address", Type.GetType("System.String"))
            RTNTable.Columns.Add("Street", Type.GetType("System.String"))
            RTNTable.Columns.Add("City", Type.GetType("System.String"))
            RTNTable.Columns.Add("State", Type.GetType("System.String"))
            RTNTable.Columns.Add("PostalCode", Type.GetType("System.String"))
            ' Both the address and phone sections have an IsPrimary value, and DataTable column
            ' names must be unique, so each is prefixed with its section name.
            RTNTable.Columns.Add("Address.IsPrimary", Type.GetType("System.Boolean"))
        End If
        If GetPrimaryPhoneNumber Then
            RTNTable.Columns.Add("PhoneNumberID", Type.GetType("System.Int32"))
            RTNTable.Columns.Add("PhoneNumberTypeID", Type.GetType("System.Int32"))
            RTNTable.Columns.Add("PhoneNumber", Type.GetType("System.String"))
            RTNTable.Columns.Add("Extension", Type.GetType("System.String"))
            RTNTable.Columns.Add("StrippedPhoneNumber", Type.GetType("System.String"))
            RTNTable.Columns.Add("PhoneNumber.IsPrimary", Type.GetType("System.Boolean"))
        End If

        If RTNData.ReturnCode = 0 And Not String.IsNullOrEmpty(RTNData1.ReturnData) Then
            Dim PropertyDetails = JObject.Parse(RTNData1.ReturnData)
            Dim DataRow = RTNTable.NewRow
            If GetPrimaryOwner Then
                Dim PrimaryOwner As JObject = CType(PropertyDetails.Item("PrimaryOwner"), JObject)
                ' An embedded owner object with no values is treated like a missing owner, giving
                ' OwnerID -1 and an empty name, as in the list version above.
                If PrimaryOwner.HasValues Then
                    DataRow("OwnerID") = PrimaryOwner.Item("OwnerID")
                    DataRow("OwnerName") = PrimaryOwner.Item("Name")
                Else
                    DataRow("OwnerID") = -1
                    DataRow("OwnerName") = String.Empty
                End If
            End If
            DataRow("PropertyID") = PropertyDetails.Item("PropertyID")
            DataRow("ShortName") = PropertyDetails.Item("ShortName")
            DataRow("Name") = PropertyDetails.Item("Name")
            DataRow("TaxID") = PropertyDetails.Item("TaxID")
            DataRow("Email") = PropertyDetails.Item("Email")
            If GetPrimaryAddress Then
                Dim PrimaryAddresses = CType(PropertyDetails.Item("Addresses"), JArray)
                ' Reads IsPrimary as a string and compares it with "True", which is what a JSON
                ' true converts to. Only the first primary address is used, even if several are
                ' flagged.
                Dim PrimaryAddress = PrimaryAddresses.FirstOrDefault(Function(x) CType(x.Item("IsPrimary"), String) = True.ToString())
                DataRow("AddressID") = PrimaryAddress.Item("AddressID")
                DataRow("AddressTypeID") = PrimaryAddress.Item("AddressTypeID")
                DataRow("Address") = PrimaryAddress.Item("Address")
                DataRow("Street") = PrimaryAddress.Item("Street")
                DataRow("City") = PrimaryAddress.Item("City")
                DataRow("State") = PrimaryAddress.Item("State")
                DataRow("PostalCode") = PrimaryAddress.Item("PostalCode")
                DataRow("Address.IsPrimary") = PrimaryAddress.Item("IsPrimary")
            End If
            If GetPrimaryPhoneNumber Then
                Dim PrimaryPhoneNumbers = CType(PropertyDetails.Item("PhoneNumbers"), JArray)
                ' Uses the same first-primary rule as the address above.
                Dim PrimaryPhoneNumber = PrimaryPhoneNumbers.FirstOrDefault(Function(x) CType(x.Item("IsPrimary"), String) = True.ToString())
                DataRow("PhoneNumberID") = PrimaryPhoneNumber.Item("PhoneNumberID")
                DataRow("PhoneNumberTypeID") = PrimaryPhoneNumber.Item("PhoneNumberTypeID")
                DataRow("PhoneNumber") = PrimaryPhoneNumber.Item("PhoneNumber")
                DataRow("Extension") = PrimaryPhoneNumber.Item("Extension")
                DataRow("StrippedPhoneNumber") = PrimaryPhoneNumber.Item("StrippedPhoneNumber")
                DataRow("PhoneNumber.IsPrimary") = PrimaryPhoneNumber.Item("IsPrimary")
            End If
            RTNTable.Rows.Add(DataRow)
        End If
        Return RTNTable
    End Function
    ''' <summary>
    ''' Returns a one-row table mapping a unit to its property ID and short name, and an empty table
    ''' with the same three columns when the call fails or returns nothing.
    ''' </summary>
    Public Function GetPropertyForUnit(ByVal RestURL As String, APIToken As String, UnitID As Integer) As DataTable
        Dim APIDataObject As New RentManagerAPIHelper
        Dim RTNData As New PFDataResponse
        Dim RTNTable As New DataTable
        Dim APIURL As String
        Dim RTNData1 As RMAPIResponse
        Dim DataRow As DataRow
        Dim PropertyDetails As JObject

        APIURL = "/Units/" & UnitID.ToString & "/Search?embeds=Property&fields=Property.Shortname,PropertyID,UnitID"
        RTNData1 = APIDataObject.GetRentManagerData(RestURL, APIToken, APIURL)
        RTNData.ProcessRMAPIError(RTNData1, False)
        RTNTable.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        RTNTable.Columns.Add("ShortName", Type.GetType("System.String"))
        RTNTable.Columns.Add("UnitID", Type.GetType("System.Int32"))
        If RTNData.ReturnCode = 0 And Not String.IsNullOrEmpty(RTNData1.ReturnData) Then
            Dim UnitDetails = JObject.Parse(RTNData1.ReturnData)
            DataRow = RTNTable.NewRow
            DataRow("PropertyID") = UnitDetails.Item("PropertyID")
            DataRow("UnitID") = UnitDetails.Item("UnitID")
            PropertyDetails = CType(UnitDetails.Item("Property"), JObject)
            ' If the embedded Property is absent, ShortName is left as DBNull while PropertyID and
            ' UnitID are still filled.
            If Not IsNothing(PropertyDetails) Then
                DataRow("ShortName") = PropertyDetails.Item("ShortName")
            End If
            RTNTable.Rows.Add(DataRow)
        End If
        Return RTNTable
    End Function

    ''' <summary>
    ''' Joins property IDs into a comma-separated list for "in" filters. For example, IDs 5 and 9
    ''' give "5,9", and an empty list gives an empty string.
    ''' </summary>
    Public Shared Function ConvertPropertyListToString(PropertyList As List(Of [Properties])) As String
        Dim ReturnValue As String = String.Empty
        For Each PropertyItem As [Properties] In PropertyList
            ReturnValue = ReturnValue & PropertyItem.PropertyID.ToString & ","
        Next
        If ReturnValue.Length > 0 Then ReturnValue = ReturnValue.TrimEnd(Char.Parse(","))
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The True argument makes any call to this method a compile error, so it remains only for
    ''' reference.
    ''' </summary>
    <Obsolete("This method causes problems, use GetPropertiesForGroupUsingEmbeds instead.", True)>
    Public Function GetPropertiesForGroup(ByVal RestURL As String, APIToken As String, PropertyGroupID As Integer, Optional ActiveOnly As Boolean = True) As DataTable
        Dim APIDataObject As New RentManagerAPIHelper
        Dim RTNData As New PFDataResponse
        Dim RTNTable As New DataTable
        Dim APIURL As String
        Dim RTNData1 As RMAPIResponse

        ' Queries through the group's sub-resource, ordered by name, with an optional active
        ' filter.
        APIURL = "/PropertyGroups/" & PropertyGroupID.ToString & "/Properties?embeds=PrimaryOwner&orderingOptions=Name&fields=Name,PrimaryOwner.Name,PrimaryOwnerID,PropertyID,ShortName,TaxID" & If(ActiveOnly = True, "&filters=IsActive,eq,true", String.Empty)
        RTNData1 = APIDataObject.GetRentManagerData(RestURL, APIToken, APIURL)
        RTNData.ProcessRMAPIError(RTNData1, False)
        RTNTable.Columns.Add("GroupID", Type.GetType("System.Int32"))
        RTNTable.Columns.Add("PropertyID", Type.GetType("System.Int32"))
        RTNTable.Columns.Add("PropertyShortName", Type.GetType("System.String"))
        RTNTable.Columns.Add("PropertyName", Type.GetType("System.String"))
        RTNTable.Columns.Add("PrimaryOwnerID", Type.GetType("System.Int32"))
        RTNTable.Columns.Add("PrimaryOwnerName", Type.GetType("System.String"))
        Dim PropertyList As JArray

        If RTNData.ReturnCode = 0 And Not String.IsNullOrEmpty(RTNData1.ReturnData) Then

            If Not String.IsNullOrEmpty(RTNData1.ReturnData) Then
                PropertyList = JArray.Parse(RTNData1.ReturnData)
            Else
                Return RTNTable
            End If

            For Each PropertyItem As JObject In PropertyList
                Dim DataRow = RTNTable.NewRow
                DataRow("GroupID") = PropertyGroupID
                DataRow("PropertyID") = PropertyItem.Item("PropertyID")
                DataRow("PropertyShortName") = PropertyItem.Item("ShortName")
                DataRow("PropertyName") = PropertyItem.Item("Name")
                DataRow("PrimaryOwnerID") = PropertyItem.Item("PrimaryOwnerID")
                Dim PrimaryOwner As JObject = CType(PropertyItem.Item("PrimaryOwner"), JObject)
                DataRow("PrimaryOwnerName") = PrimaryOwner.Item("Name")
                RTNTable.Rows.Add(DataRow)
            Next
        End If
        Return RTNTable
    End Function

    ''' <summary>
    ''' Looks up a group's properties with a search filter on PropertyGroups.PropertyGroupID,
    ''' returning only Name, PropertyID and ShortName. The typed list is also serialized into
    ''' ReturnDataAsJSON, which is left empty when no list came back.
    ''' </summary>
    Public Function GetPropertiesForGroupUsingEmbeds(RestURL As String, APIToken As String, PropertyGroupID As Integer) As PFDataResponse
        Dim APIDataObject As New RentManagerAPIHelper

        ' Get-Properties + Group ID
        Dim RTNList As New List(Of Properties.[Property])
        Dim APIURL As String = "/Properties/Search?filterExpression=PropertyGroups.PropertyGroupID,eq," & PropertyGroupID.ToString & "&fields=Name,PropertyID,ShortName"
        Dim RTNData = APIDataObject.GetRentManagerData(Of Properties.[Property])(RestURL, APIToken, APIURL)
        If RTNData.ValueList IsNot Nothing Then
            RTNData.ReturnDataAsJSON = JsonConvert.SerializeObject(RTNData.ValueList)
        Else
            RTNData.ReturnDataAsJSON = String.Empty
        End If
        Return RTNData
    End Function
    ''' <summary>
    ''' Finds the property's primary owner, runs the owner's available-cash report for today, and
    ''' returns that property's AvailableCash row in ReturnDataAsDecimal. Unless the owner lookup
    ''' gives exactly one row, it stops with ReturnCode -1 before running the report.
    ''' </summary>
    Public Function GetAvailableCashBalanceForProperty(RestURL As String, APIToken As String, PropertyID As Integer, UseOpenPayables As Boolean, UseSecurityDeposits As Boolean, UseReserve As Boolean) As PFDataResponse
        Dim RTNData As New PFDataResponse
        Dim Owners As New Owners
        Dim PrimaryOwnerDT = Owners.GetPrimaryOwnerForProperty(RestURL, APIToken, PropertyID)
        If PrimaryOwnerDT.Rows.Count <> 1 Then
            RTNData.ReturnCode = -1
            RTNData.ErrorMessage = "Could not get owner for property"
            Return RTNData
        End If
        Dim PrimaryOwnerID As Integer = CInt(PrimaryOwnerDT(0).Item("OwnerID"))
        ' Both report dates are today, and the flags decide whether open payables, security
        ' deposits and reserves are included in the figure.
        RTNData = Owners.GetAvailableCashBalanceReport(RestURL, APIToken, Date.Today, Date.Today, UseOpenPayables, UseSecurityDeposits, UseReserve, RentManagerAPIHelper.GetOptionsReturnType.ReturnJSONStream, PrimaryOwnerID, False)
        Dim RTNDecimal As Decimal
        Dim Counter As Integer
        If RTNData.ReturnCode = 0 And Not String.IsNullOrEmpty(RTNData.ReturnDataAsJSON) Then
            Dim JSONData As JObject = JObject.Parse(RTNData.ReturnDataAsJSON)
            ' The report's rows sit in the "Grid1" array, one per property of the owner, so the
            ' target property has to be picked out by ID.
            Dim JSONData2 As JArray = JArray.Parse(JSONData.Item("Grid1").ToString)
            For Each JSONData3 In JSONData2
                If CInt(JSONData3("PropertyID")) = PropertyID Then
                    RTNDecimal = CDec(JSONData3("AvailableCash"))
                    Exit For
                Else
                    Counter = Counter + 1
                End If
            Next
            ' Counter counts rows skipped before a match. With 3 rows and a match at the third,
            ' Counter is 2, which is below 3. With no match it reaches 3, and an empty grid gives
            ' 0 >= 0, so both cases return the error.
            If Counter >= JSONData2.Count Then
                Return New PFDataResponse With {.ReturnCode = -1, .ErrorMessage = "Did not find the property ID in the report data."}
            End If
            RTNData.ReturnDataAsDecimal = RTNDecimal
        End If
        Return RTNData
    End Function

    ''' <summary>
    ''' Private deserialization target for GetProperties, adding TaxID and the nested PrimaryOwner
    ''' to the base fields. PrimaryOwner stays Nothing when the owner was not requested or not
    ''' embedded.
    ''' </summary>
    Private Class PropertyForGetProperties
        Inherits [Property]

        Property TaxID As String
        Property PrimaryOwner As PropertyPrimaryOwner

        Class PropertyPrimaryOwner
            Property OwnerID As Integer
            Property Name As String
        End Class
    End Class
    
    ''' <summary>
    ''' Deserialization target for the rent charge type search. RentChargeTypeItems holds only
    ''' ChargeTypeID values.
    ''' </summary>
    Private Class PropertyForGetPropertiesRentChargeTypesOwnersForProperties
        Inherits PropertyForGetProperties

        Property PrimaryOwnerID As Integer
        Property RentChargeTypeItems As IList(Of PropertyRentChargeTypeItems)

        Class PropertyRentChargeTypeItems
            Property ChargeTypeID As Integer
        End Class
    End Class

    ''' <summary>
    ''' Posts a property search that returns each property's primary owner and rent charge type IDs,
    ''' and copies the typed list into ReturnDataAsJSON as a JSON string.
    ''' </summary>
    Public Function GetPropertiesRentChargeTypesOwnersForProperties(RestURL As String, APIToken As String, PropertyIDs As List(Of [Properties]), Optional ActiveOnly As Boolean = True) As PFDataResponse
        Dim APIDataObject As New RentManagerAPIHelper
        Dim APIURL As String
        Dim RTNData As New PFDataResponse(Of PropertyForGetPropertiesRentChargeTypesOwnersForProperties)
        Dim RTNTable As New DataTable
        Dim FilterString As String = String.Empty
        ' For IDs 5 and 9 with ActiveOnly, the filter becomes
        ' "PropertyID,in,(5,9);IsActive,eq,true". With no IDs and ActiveOnly False it stays empty,
        ' so the search is unfiltered.
        If PropertyIDs.Count > 0 Or ActiveOnly = True Then
            If PropertyIDs.Count > 0 Then
                FilterString = "PropertyID,in,(" & Properties.ConvertPropertyListToString(PropertyIDs) & ");"
            End If
            If ActiveOnly = True Then
                FilterString = FilterString & "IsActive,eq,true;"
            End If
            FilterString = FilterString.TrimEnd(";")
        End If
        APIURL = "/Properties/Search"
        Dim Options As New RentManagerAPIHelper.GetOptionsModel With {.FilterExpression = FilterString, .Fields = "PropertyID,Shortname,PrimaryOwnerID,PrimaryOwner.Name,RentChargeTypeItems.ChargeTypeID", .Embeds = "PrimaryOwner,RentChargeTypeItems"}
        RTNData = APIDataObject.PostRentManagerData(Of PropertyForGetPropertiesRentChargeTypesOwnersForProperties)(RestURL, APIToken, APIURL, Options)
        If RTNData.ValueList IsNot Nothing Then
            RTNData.ReturnDataAsJSON = JsonConvert.SerializeObject(RTNData.ValueList)
        Else
            RTNData.ReturnDataAsJSON = String.Empty
        End If
        Return RTNData
    End Function

    ''' <summary>
    ''' Posts a tenant search asking for each tenant's embedded property, and returns the raw reply
    ''' as processed by ProcessRMAPIError. Parsing the result is left to the caller.
    ''' </summary>
    Public Function GetPropertiesForTenants(RestURL As String, APIToken As String, TenantList As List(Of Tenants)) As PFDataResponse
        Dim APIDataObject As New RentManagerAPIHelper
        Dim APIURL As String
        Dim RTNData As New PFDataResponse
        Dim RTNTable As New DataTable
        Dim FilterString As String = String.Empty
        APIURL = "/Tenants/Search"
        Dim Options As New RentManagerAPIHelper.GetOptionsModel With {.Fields = "TenantID,Property(PropertyID,ShortName,Name)", .FilterExpression = "TenantID,in,(" & Tenants.ConvertTenantListToString(TenantList) & ")", .Embeds = "Property", .PageNumber = -1, .PageSize = -1}
        ' This overload takes the options already serialized to JSON, unlike the generic
        ' PostRentManagerData calls elsewhere that take the options object.
        Dim RTNMessage1 As RMAPIResponse = APIDataObject.PostRentManagerData(RestURL, APIToken, APIURL, JsonConvert.SerializeObject(Options), Nothing)
        RTNData.ProcessRMAPIError(RTNMessage1, False)
        Return RTNData
    End Function

    Public Function GetUserDefinedFieldList(RestURL As String, APIToken As String) As IList(Of UserDefinedFields)
        ' Maps the table from GetUserDefinedFields into UserDefinedFields objects. The nullable
        ' Field types turn DBNull into Nothing for those columns, but UserDefinedFieldID is read
        ' as a plain Integer, so each row needs a value there.
        Dim Results = From row In GetUserDefinedFields(RestURL, APIToken).AsEnumerable Select New UserDefinedFields With {.UserDefinedFieldID = row.Field(Of Integer)("UserDefinedFieldID"), .Name = row.Field(Of String)("Name"), .IsRequired = row.Field(Of Boolean?)("IsRequired"), .FieldType = row.Field(Of String)("FieldType"), .ComboList = row.Field(Of String)("ComboList"), .DefaultValue = row.Field(Of String)("DefaultValue"), .PrecisionValue = row.Field(Of Integer?)("PrecisionValue"), .SortOrder = row.Field(Of Integer?)("SortOrder")}
        Return Results.ToList
    End Function

    ''' <summary>
    ''' Fetches the property user-defined field definitions and hands the processed response to
    ''' UserDefinedFields.CreateUserDefinedFieldDatatable, which builds the returned table.
    ''' </summary>
    Public Function GetUserDefinedFields(RestURL As String, APIToken As String) As DataTable
        Dim APIDataObject As New RentManagerAPIHelper
        Dim APIURL As String
        Dim RTNData As New PFDataResponse
        APIURL = "/Properties/UserDefinedFields"
        Dim RTNData1 As RMAPIResponse = APIDataObject.GetRentManagerData(RestURL, APIToken, APIURL)
        RTNData.ProcessRMAPIError(RTNData1, False)
        Dim UDF As New UserDefinedFields
        Return UDF.CreateUserDefinedFieldDatatable(RTNData)
    End Function

    ''' <summary>
    ''' Returns the raw user-defined values reply, optionally filtered by property and field IDs and
    ''' optionally embedding basic property details.
    ''' </summary>
    Public Function GetUserDefinedValues(RestURL As String, APIToken As String, Filter As UserDefinedFields.GetUserDefinedValueParms) As PFDataResponse
        Dim APIDataObject As New RentManagerAPIHelper
        Dim APIURL As String
        Dim RTNData As New PFDataResponse
        Dim RTNTable As New DataTable
        Dim FilterString As String = String.Empty

        'Handle the PropertyIDs
        Dim PropertyIDsFilterString As String = String.Empty
        If Filter.PropertyIDs IsNot Nothing AndAlso Filter.PropertyIDs.Count > 0 Then
            PropertyIDsFilterString = ("Property.PropertyID,in,(" & String.Join(",", Filter.PropertyIDs.Select(Function(x) x.ToString()).ToArray()) & ");")
        End If
        
        'Handle the UserDefinedFieldIDs
        Dim UserDefinedFieldIDsFilterString As String = String.Empty
        If Filter.UserDefinedFieldIDs IsNot Nothing AndAlso Filter.UserDefinedFieldIDs.Count > 0 Then
            UserDefinedFieldIDsFilterString = ("UserDefinedFieldID,in,(" & String.Join(",", Filter.UserDefinedFieldIDs.Select(Function(x) x.ToString()).ToArray()) & ");")
        End If
        
        ' Each part ends in a semicolon, so they join directly and only the final one is trimmed.
        ' For example, properties 1 and 2 with field 10 give
        ' "Property.PropertyID,in,(1,2);UserDefinedFieldID,in,(10)".
        FilterString = PropertyIDsFilterString & UserDefinedFieldIDsFilterString
        FilterString = FilterString.TrimEnd(";")

        Dim Fields As String = ("UserDefinedValueID,UserDefinedFieldID,ParentID," &
        "Name,Value," &
        If(Filter.IncludePropertyInfo, "Property(PropertyID,Name,ShortName,IsActive,PropertyType),", String.Empty)).TrimEnd(",")
        Dim Embeds As String = (If(Filter.IncludePropertyInfo, "Property,", String.Empty)).TrimEnd(",")
        ' The filters and embeds parameters are appended only when non-empty. With no filters and
        ' no property info, the URL is just the base path plus
        ' "?fields=UserDefinedValueID,UserDefinedFieldID,ParentID,Name,Value".
        APIURL = ("/Properties/UserDefinedValues?fields=" & Fields) & If(FilterString.Length > 0, ("&filters=" & FilterString), String.Empty) & If(Embeds.Length > 0, ("&embeds=" & Embeds), String.Empty)
        Dim RTNMessage1 As RMAPIResponse = APIDataObject.GetRentManagerData(RestURL, APIToken, APIURL)
        RTNData.ProcessRMAPIError(RTNMessage1, False)
        Return RTNData
    End Function
    ''' <summary>
    ''' Returns all property address types as a table ordered by SortOrder. The table keeps its four
    ''' columns and has no rows when the call fails.
    ''' </summary>
    Public Function GetPropertyAddressTypes(RestURL As String, APIToken As String) As DataTable
        Dim APIDataObject As New RentManagerAPIHelper
        Dim RTNData As New PFDataResponse
        Dim APIURL As String
        Dim RTNData1 As RMAPIResponse
        Dim RTNTable As New DataTable
        Dim DataRow As DataRow
        Dim DataArray As JArray

        APIURL = "/Properties/AddressTypes"
        RTNData1 = APIDataObject.GetRentManagerData(RestURL, APIToken, APIURL)
        RTNData.ProcessRMAPIError(RTNData1, False)
        RTNTable.Columns.Add("AddressTypeID", Type.GetType("System.Int32"))
        RTNTable.Columns.Add("Name", Type.GetType("System.String"))
        RTNTable.Columns.Add("Description", Type.GetType("System.String"))
        RTNTable.Columns.Add("SortOrder", Type.GetType("System.Int32"))
        If RTNData.ReturnCode = 0 And Not String.IsNullOrEmpty(RTNData1.ReturnData) Then
            DataArray = JArray.Parse(RTNData1.ReturnData)
            For Each TypeObject As JObject In DataArray
                DataRow = RTNTable.NewRow
                DataRow("AddressTypeID") = TypeObject.Item("AddressTypeID")
                DataRow("Name") = TypeObject.Item("Name")
                DataRow("Description") = TypeObject.Item("Description")
                DataRow("SortOrder") = TypeObject.Item("SortOrder")
                RTNTable.Rows.Add(DataRow)
            Next
        End If
        Dim myview As DataView = New DataView(RTNTable)
        myview.Sort = "SortOrder"
        RTNTable = myview.ToTable
        Return RTNTable
    End Function

    ''' <summary>
    ''' Finds active properties whose primary address matches every supplied part exactly. Street is
    ''' required and at least one of city, state or postal code must be given, and missing input
    ''' throws ArgumentNullException before any request is made.
    ''' </summary>
    Public Function FindPropertiesByAddress(RestURL As String, APIToken As String, address As Address) As PFDataResponse(Of Properties)
        If String.IsNullOrEmpty(address.Street) Then
            Throw New ArgumentNullException("Street")
        End If
        If String.IsNullOrEmpty(address.City) AndAlso String.IsNullOrEmpty(address.State) AndAlso String.IsNullOrEmpty(address.PostalCode) Then
            Throw New ArgumentNullException("City, State and Postal Code")
        End If


        ' Each supplied part appends one more eq term after the fixed active and primary-address
        ' terms. For example, street "1 Main St" and city "Springfield" give
        ' "IsActive,eq,True;Addresses.IsPrimary,eq,True;Addresses.City,eq,Springfield;Addresses.Street,eq,1
        ' Main St".
        Dim FilterString As String = "IsActive,eq,True;Addresses.IsPrimary,eq,True"
        If Not String.IsNullOrEmpty(address.City) Then
            FilterString = FilterString & $";Addresses.City,eq,{address.City}"
        End If
        If Not String.IsNullOrEmpty(address.State) Then
            FilterString = FilterString & $";Addresses.State,eq,{address.State}"
        End If
        If Not String.IsNullOrEmpty(address.PostalCode) Then
            FilterString = FilterString & $";Addresses.PostalCode,eq,{address.PostalCode}"
        End If
        If Not String.IsNullOrEmpty(address.Street) Then
            FilterString = FilterString & $";Addresses.Street,eq,{address.Street}"
        End If


        ' Only PropertyID is requested, so the returned Properties items carry IDs alone and other
        ' details need a follow-up lookup.
        Dim Fields As String = "PropertyID"

        Dim APIURL As String = "/Properties/Search"

        Dim options As New RentManagerAPIHelper.GetOptionsModel() With {.FilterExpression=FilterString, .Fields = Fields, .PageNumber=-1, .PageSize=-1}

        Dim APIDataObject As New RentManagerAPIHelper
        Dim response = APIDataObject.PostRentManagerData(Of Properties)(RestURL, APIToken, APIURL, options)

        Return response
    End Function

    ''' <summary>
    ''' Runs one search per address part on thread-pool tasks, using exact matches for city and
    ''' state and contains matches for the postal code and each street word. It returns one response
    ''' per search in the order started, each labelled in ReturnDataAsString, so the caller can
    ''' score properties by how many searches found them.
    ''' </summary>
    Public Function FindPropertiesBySemiAddress(RestURL As String, APIToken As String, address As Address) As IEnumerable(Of PFDataResponse(Of Properties))
        If String.IsNullOrEmpty(address.Street) Then
            Throw New ArgumentNullException("Street")
        End If
        If String.IsNullOrEmpty(address.City) AndAlso String.IsNullOrEmpty(address.State) AndAlso String.IsNullOrEmpty(address.PostalCode) Then
            Throw New ArgumentNullException("City, state and postal code")
        End If

        ' Splitting on single spaces means "12 Oak Rd" gives three contains-searches ("12", "Oak",
        ' "Rd"), and two spaces in a row give an empty word that still becomes its own search.
        Dim streetparts As String() = address.Street.Split(" ")
        Dim tasks As New List(Of Task(Of PFDataResponse(Of Properties)))()
        If Not String.IsNullOrEmpty(address.City) Then
            tasks.Add(Task.Run(Function() FindPropertiesFuzzyByAddressHelper(RestURL, APIToken, "city", $"Addresses.City,eq,{address.City}")))
        End If
        If Not String.IsNullOrEmpty(address.State) Then
            tasks.Add(Task.Run(Function() FindPropertiesFuzzyByAddressHelper(RestURL, APIToken, "state", $"Addresses.State,eq,{address.State}")))
        End If
        If Not String.IsNullOrEmpty(address.PostalCode) Then
            tasks.Add(Task.Run(Function() FindPropertiesFuzzyByAddressHelper(RestURL, APIToken, "postalCode", $"Addresses.PostalCode,ct,{address.PostalCode}")))
        End If
        If Not String.IsNullOrEmpty(address.Street) Then
            For Each streetpart As String In streetparts
                tasks.Add(Task.Run(Function() FindPropertiesFuzzyByAddressHelper(RestURL, APIToken, "street", $"Addresses.Street,ct,{streetpart}")))
            Next
        End If

        ' Blocks until every search finishes. If any task throws, WaitAll raises an
        ' AggregateException instead of returning partial results.
        Task.WaitAll(tasks.ToArray())

        Return tasks.[Select](Of PFDataResponse(Of Properties))(Function(task) task.Result)
    End Function

    ''' <summary>
    ''' Works like FindPropertiesBySemiAddress but starts no street searches. Street must still be
    ''' present to pass the checks, yet it never reaches a filter, so only city, state and postal
    ''' code drive the results.
    ''' </summary>
    Public Function FindPropertiesByFuzzyAddress(RestURL As String, APIToken As String, address As Address) As IEnumerable(Of PFDataResponse(Of Properties))
        If String.IsNullOrEmpty(address.Street) Then
            Throw New ArgumentNullException("Street")
        End If
        If String.IsNullOrEmpty(address.City) AndAlso String.IsNullOrEmpty(address.State) AndAlso String.IsNullOrEmpty(address.PostalCode) Then
            Throw New ArgumentNullException("City, state and postal code")
        End If

        Dim streetparts As String() = address.Street.Split(" ")
        Dim tasks As New List(Of Task(Of PFDataResponse(Of Properties)))()
        If Not String.IsNullOrEmpty(address.City) Then
            tasks.Add(Task.Run(Function() FindPropertiesFuzzyByAddressHelper(RestURL, APIToken, "city", $"Addresses.City,eq,{address.City}")))
        End If
        If Not String.IsNullOrEmpty(address.State) Then
            tasks.Add(Task.Run(Function() FindPropertiesFuzzyByAddressHelper(RestURL, APIToken, "state", $"Addresses.State,eq,{address.State}")))
        End If
        If Not String.IsNullOrEmpty(address.PostalCode) Then
            tasks.Add(Task.Run(Function() FindPropertiesFuzzyByAddressHelper(RestURL, APIToken, "postalCode", $"Addresses.PostalCode,ct,{address.PostalCode}")))
        End If

        Task.WaitAll(tasks.ToArray())

        Return tasks.[Select](Of PFDataResponse(Of Properties))(Function(task) task.Result)
    End Function

    ''' <summary>
    ''' Runs one active-only search with a single extra filter term and returns PropertyID values
    ''' only. The filterName written into ReturnDataAsString is what lets the parallel callers tell
    ''' their results apart after WaitAll.
    ''' </summary>
    Private Function FindPropertiesFuzzyByAddressHelper(RestURL As String, APIToken As String, filterName As String,
                                                        filter As String) As PFDataResponse(Of Properties)
        Dim FilterString As String = $"IsActive,eq,true;{filter}"


        Dim Fields As String = "PropertyID"

        Dim APIURL As String = "/Properties/Search"

        Dim options As New RentManagerAPIHelper.GetOptionsModel() With {.FilterExpression=FilterString, .Fields = Fields, .PageNumber=-1, .PageSize=-1}

        ' A separate helper instance is created on each call, so concurrent tasks do not share one
        ' RentManagerAPIHelper object.
        Dim APIDataObject2 As New RentManagerAPIHelper
        Dim response = APIDataObject2.PostRentManagerData(Of Properties)(RestURL, APIToken, APIURL, options)
        response.ReturnDataAsString = filterName

        Return response
    End Function
End Class
