''' <summary>
''' Models a custom field definition and fetches field definitions, their option lists and their
''' stored values from a REST API. Each query method builds a REST path with an explicit field list
''' and an optional filter string, passes it to RentManagerAPIHelper, and runs the reply through
''' PFDataResponse.ProcessRMAPIError. Results come back either raw in a PFDataResponse or copied
''' into a DataTable. GetUserDefinedFieldComboList builds on GetUserDefinedField, and
''' CreateUserDefinedFieldDatatable turns a list reply into a table ordered by SortOrder. The
''' tenant, prospect and link queries share ConvertUserDefinedFieldsListToString to render their ID
''' filters, and instances compare and hash by UserDefinedFieldID alone.
''' </summary>
Public Class UserDefinedFields
    ' Class variables 
    Private Const ComboListSeparator As String = "|"
    Private _UserDefinedFieldID As Integer
    Private _Name As String
    Private _DisplayName As String
    Private _ComboList As String
    Private _DefaultValue As String
    Private _FieldType As String
    ''' <summary>
    ''' Nullable so that a value the API left out stays distinct from False or zero.
    ''' </summary>
    Private _IsRequired As Boolean?
    Private _ParentType As String
    Private _PrecisionValue As Integer?
    Private _SortOrder As Integer?
    Private _ProspectUserDefinedFieldLink As ProspectUserDefinedFieldLinkModel
    
    ' Public Properties 
    Public Property UserDefinedFieldID As Integer
        Get
            Return _UserDefinedFieldID
        End Get
        Set(value As Integer)
            _UserDefinedFieldID = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property DisplayName As String
        Get
            Return _DisplayName
        End Get
        Set(value As String)
            _DisplayName = value
        End Set
    End Property

    Public Property ComboList As String
        Get
            Return _ComboList
        End Get
        Set(value As String)
            _ComboList = value
        End Set
    End Property

    Public Property DefaultValue As String
        Get
            Return _DefaultValue
        End Get
        Set(value As String)
            _DefaultValue = value
        End Set
    End Property

    Public Property FieldType As String
        Get
            Return _FieldType
        End Get
        Set(value As String)
            _FieldType = value
        End Set
    End Property

    Public Property IsRequired As Boolean?
        Get
            Return _IsRequired
        End Get
        Set(value As Boolean?)
            _IsRequired = value
        End Set
    End Property

    Public Property ParentType As String
        Get
            Return _ParentType
        End Get
        Set(value As String)
            _ParentType = value
        End Set
    End Property

    Public Property PrecisionValue As Integer?
        Get
            Return _PrecisionValue
        End Get
        Set(value As Integer?)
            _PrecisionValue = value
        End Set
    End Property

    Public Property SortOrder As Integer?
        Get
            Return _SortOrder
        End Get
        Set(value As Integer?)
            _SortOrder = value
        End Set
    End Property

    Public Property ProspectUserDefinedFieldLink As ProspectUserDefinedFieldLinkModel
        Get
            Return _ProspectUserDefinedFieldLink
        End Get
        Set(value As ProspectUserDefinedFieldLinkModel)
            _ProspectUserDefinedFieldLink = value
        End Set
    End Property

    ''' <summary>
    ''' TryCast turns any object that is not a UserDefinedFields into Nothing, which the typed
    ''' overload answers with False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, UserDefinedFields))
    End Function

    ''' <summary>
    ''' Identity rests on UserDefinedFieldID only, so two instances with different names or settings
    ''' but the same ID are equal.
    ''' </summary>
    Public Overloads Function Equals(other As UserDefinedFields) As Boolean
        Return other IsNot Nothing AndAlso
           UserDefinedFieldID = other.UserDefinedFieldID
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Built from the ID alone so that it matches Equals; for example, ID 5 hashes to 95.
        Return UserDefinedFieldID.GetHashCode * 19
    End Function

    ''' <summary>
    ''' Supports the use and linking of items to generic RM fields that are custom developed for the client. 
    ''' </summary>
    Public Function GetUserDefinedField(RestURL As String, APIToken As String, UserDefinedFieldID As Integer) As DataTable
        Dim rmAPI As New RentManagerAPIHelper
        Dim rspData As New PFDataResponse
        Dim restCommand As String
        Dim apiResponse As RMAPIResponse
        Dim dtData As New DataTable

        ' The ID goes into the path and the reply is limited to the listed fields; DisplayName is
        ' not requested, so it never reaches the table.
        restCommand = "/UserDefinedFields/" & UserDefinedFieldID.ToString &
                  "/Search?fields=ComboList,DefaultValue,FieldType,IsRequired,Name,ParentType,PrecisionValue,SortOrder,UserDefinedFieldID"
        apiResponse = rmAPI.GetRentManagerData(RestURL, APIToken, restCommand)
        ' The outcome is read back through rspData.ReturnCode below, so this call must come before
        ' the check.
        rspData.ProcessRMAPIError(apiResponse, False)

        ' The table schema is always created, so callers get the same columns even when no row is
        ' added.
        dtData.Columns.Add("UserDefinedFieldID", Type.GetType("System.Int32"))
        dtData.Columns.Add("Name", Type.GetType("System.String"))
        dtData.Columns.Add("ComboList", Type.GetType("System.String"))
        dtData.Columns.Add("DefaultValue", Type.GetType("System.String"))
        dtData.Columns.Add("FieldType", Type.GetType("System.String"))
        dtData.Columns.Add("IsRequired", Type.GetType("System.Boolean"))
        dtData.Columns.Add("ParentType", Type.GetType("System.String"))
        dtData.Columns.Add("PrecisionValue", Type.GetType("System.Int32"))
        dtData.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        ' With a nonzero return code or an empty reply, the method returns the empty, typed table
        ' instead of failing.
        If rspData.ReturnCode = 0 And Not String.IsNullOrEmpty(apiResponse.ReturnData) Then
            Dim objResponse As Newtonsoft.Json.Linq.JObject
            Dim row As DataRow

            ' The reply is parsed as a single JSON object, so the text must be an object and not
            ' an array.
            objResponse = Newtonsoft.Json.Linq.JObject.Parse(apiResponse.ReturnData)
            row = dtData.NewRow
            ' Each JSON token is copied into the column of the same name, where the DataTable
            ' converts it to that column's type.
            row("UserDefinedFieldID") = objResponse("UserDefinedFieldID")
            row("Name") = objResponse("Name")
            row("ComboList") = objResponse("ComboList")
            row("DefaultValue") = objResponse("DefaultValue")
            row("FieldType") = objResponse("FieldType")
            row("IsRequired") = objResponse("IsRequired")
            row("ParentType") = objResponse("ParentType")
            row("PrecisionValue") = objResponse("PrecisionValue")
            row("SortOrder") = objResponse("SortOrder")
            dtData.Rows.Add(row)
        End If

        Return dtData
    End Function


    ''' <summary>
    ''' Returns one row per option, with its zero-based position in Index and its text in Value.
    ''' </summary>
    Public Function GetUserDefinedFieldComboList(RestURL As String, APIToken As String, UserDefinedFieldID As Integer) As DataTable
        Dim dtData As New DataTable
        Dim dtUserDefinedField As DataTable

        dtData.Columns.Add("Index", Type.GetType("System.Int32"))
        dtData.Columns.Add("Value", Type.GetType("System.String"))

        dtUserDefinedField = GetUserDefinedField(RestURL, APIToken, UserDefinedFieldID)
        ' Anything other than exactly one fetched definition, including a failed call, yields the
        ' empty Index/Value table.
        If Not dtUserDefinedField.Rows.Count = 1 Then
            Return dtData
        End If

        Dim strComboList As String
        strComboList = dtUserDefinedField(0)("ComboList")
        ' Text without the separator yields no rows, so a single option such as "Red" gives an
        ' empty table; "Red|Green|Blue" gives rows (0,Red), (1,Green), (2,Blue), and "A||B" keeps
        ' an empty middle entry at index 1.
        If Len(strComboList) > 0 And strComboList.Contains(ComboListSeparator) Then
            Dim aryComboList As String()

            aryComboList = strComboList.Split(ComboListSeparator)
            For i = 0 To aryComboList.GetUpperBound(0)
                Dim row As DataRow
                row = dtData.NewRow
                row("Index") = i
                row("Value") = aryComboList(i)
                dtData.Rows.Add(row)
            Next
        End If

        Return dtData
    End Function

    ''' <summary>
    ''' Values are returned unparsed in the PFDataResponse; the caller decodes them.
    ''' </summary>
    Public Function GetUserDefinedValuesForTenantList(RestURL As String, APIToken As String, TenantIDs As List(Of Tenants), UserDefinedFieldList As List(Of UserDefinedFields)) As PFDataResponse
        Dim rmAPI As New RentManagerAPIHelper
        Dim rspData As New PFDataResponse
        Dim dtData As New DataTable
        Dim restCommand As String
        Dim apiResponse As RMAPIResponse
        Dim strFilter As String = String.Empty

        ' With both lists empty, no filter is appended and the request covers all tenant values.
        If TenantIDs.Count > 0 Or UserDefinedFieldList.Count > 0 Then
            strFilter = "&filters="
            If TenantIDs.Count > 0 Then
                strFilter = strFilter & "ParentID,in,(" & Tenants.ConvertTenantListToString(TenantIDs) & ")"
                ' The semicolon joins the two conditions only when both lists contribute one; with
                ' only the field list holding ID 7, the filter is
                ' "&filters=UserDefinedFieldID,in,(7)".
                If UserDefinedFieldList.Count > 0 Then
                    strFilter = strFilter & ";"
                End If
            End If
            If UserDefinedFieldList.Count > 0 Then
                strFilter = strFilter & "UserDefinedFieldID,in,(" & ConvertUserDefinedFieldsListToString(UserDefinedFieldList) & ")"
            End If

        End If

        ' The requested fields match the ParentID, UserDefinedFieldID, UserDefinedValueID and
        ' Value properties of UserDefinedValue.
        restCommand = "/Tenants/UserDefinedValues?fields=ParentID,UserDefinedFieldID,UserDefinedValueID,Value" & strFilter
        apiResponse = rmAPI.GetRentManagerData(RestURL, APIToken, restCommand)
        rspData.ProcessRMAPIError(apiResponse, False)

        Return rspData
    End Function

    ''' <summary>
    ''' Same filter rules as the tenant version, but ParentID holds prospect IDs and the path
    ''' targets prospect values.
    ''' </summary>
    Public Function GetUserDefinedValuesForProspectList(RestURL As String, APIToken As String, ProspectIDs As List(Of Prospects), UserDefinedFieldList As List(Of UserDefinedFields)) As PFDataResponse
        Dim rmAPI As New RentManagerAPIHelper
        Dim rspData As New PFDataResponse
        Dim dtData As New DataTable
        Dim restCommand As String
        Dim apiResponse As RMAPIResponse
        Dim strFilter As String = String.Empty

        ' Empty prospect and field lists leave the filter out, so every prospect value is
        ' requested.
        If ProspectIDs.Count > 0 Or UserDefinedFieldList.Count > 0 Then
            strFilter = "&filters="
            If ProspectIDs.Count > 0 Then
                strFilter = strFilter & "ParentID,in,(" & Prospects.ConvertProspectListToString(ProspectIDs) & ")"
                If UserDefinedFieldList.Count > 0 Then
                    strFilter = strFilter & ";"
                End If
            End If
            If UserDefinedFieldList.Count > 0 Then
                strFilter = strFilter & "UserDefinedFieldID,in,(" & ConvertUserDefinedFieldsListToString(UserDefinedFieldList) & ")"
            End If

        End If

        restCommand = "/Prospects/UserDefinedValues?fields=ParentID,UserDefinedFieldID,UserDefinedValueID,Value" & strFilter
        apiResponse = rmAPI.GetRentManagerData(RestURL, APIToken, restCommand)
        rspData.ProcessRMAPIError(apiResponse, False)

        Return rspData
    End Function

    ''' <summary>
    ''' IDs 3, 8 and 12 give "3,8,12," and then "3,8,12" after trimming; an empty list gives an
    ''' empty string, which the callers avoid by checking Count first.
    ''' </summary>
    Public Shared Function ConvertUserDefinedFieldsListToString(UserDefinedFieldList As List(Of UserDefinedFields)) As String
        Dim strUDFList As String = String.Empty
        For Each udf In UserDefinedFieldList
            strUDFList = strUDFList & udf.UserDefinedFieldID.ToString & ","
        Next
        If strUDFList.Length > 0 Then
            strUDFList = strUDFList.TrimEnd(","c)
        End If

        Return strUDFList
    End Function

    ''' <summary>
    ''' Expects a reply whose ReturnDataAsJSON is a JSON array of definition objects and returns
    ''' those records as a table ordered by SortOrder.
    ''' </summary>
    Public Function CreateUserDefinedFieldDatatable(rspUDF As PFDataResponse) As DataTable
        Dim dtUserDefinedFields As New DataTable
        Dim drNew As DataRow

        dtUserDefinedFields.Columns.Add("UserDefinedFieldID", Type.GetType("System.Int32"))
        dtUserDefinedFields.Columns.Add("Name", Type.GetType("System.String"))
        dtUserDefinedFields.Columns.Add("IsRequired", Type.GetType("System.Boolean"))
        dtUserDefinedFields.Columns.Add("FieldType", Type.GetType("System.String"))
        dtUserDefinedFields.Columns.Add("ComboList", Type.GetType("System.String"))
        dtUserDefinedFields.Columns.Add("DefaultValue", Type.GetType("System.String"))
        dtUserDefinedFields.Columns.Add("PrecisionValue", Type.GetType("System.Int32"))
        dtUserDefinedFields.Columns.Add("SortOrder", Type.GetType("System.Int32"))
        ' A failed or empty reply still produces the typed, empty table through the sort step
        ' below.
        If rspUDF.ReturnCode = 0 And Not String.IsNullOrEmpty(rspUDF.ReturnDataAsJSON) Then
            Dim objResponse As Newtonsoft.Json.Linq.JArray
            objResponse = Newtonsoft.Json.Linq.JArray.Parse(rspUDF.ReturnDataAsJSON)
            ' Each array element is cast to JObject, so every element must be an object.
            For Each record As Newtonsoft.Json.Linq.JObject In objResponse
                drNew = dtUserDefinedFields.NewRow
                drNew("UserDefinedFieldID") = record("UserDefinedFieldID")
                drNew("Name") = record("Name")
                ' Optional keys are copied only when present; an absent key leaves the column
                ' DBNull rather than a default value.
                If Not IsNothing(record("IsRequired")) Then
                    drNew("IsRequired") = record("IsRequired")
                End If
                drNew("FieldType") = record("FieldType")
                If Not IsNothing(record("ComboList")) Then
                    drNew("ComboList") = record("ComboList")
                End If
                If Not IsNothing(record("DefaultValue")) Then
                    drNew("DefaultValue") = record("DefaultValue")
                End If
                If Not IsNothing(record("PrecisionValue")) Then
                    drNew("PrecisionValue") = record("PrecisionValue")
                End If
                ' A missing SortOrder key gives Nothing from the indexer, which is replaced with
                ' DBNull.Value.
                drNew("SortOrder") = If(record("SortOrder"), DBNull.Value)
                dtUserDefinedFields.Rows.Add(drNew)
            Next
        End If
        ' DataView.ToTable returns a new table in the view's sort order, so callers receive sorted
        ' rows rather than insertion order.
        Dim dv As DataView = New DataView(dtUserDefinedFields)
        dv.Sort = "SortOrder"

        Return dv.ToTable
    End Function

    ''' <summary>
    ''' Returns each field's ID and name with its embedded prospect-to-tenant field link, unparsed,
    ''' in the PFDataResponse.
    ''' </summary>
    Public Function GetUserDefinedFieldProspectLinkForUserDefinedFieldList(RestURL As String, APIToken As String, UserDefinedFieldList As List(Of UserDefinedFields)) As PFDataResponse
        Dim rmAPI As New RentManagerAPIHelper
        Dim rspData As New PFDataResponse
        Dim dtData As New DataTable
        Dim restCommand As String
        Dim apiResponse As RMAPIResponse
        Dim strFilter As String = String.Empty

        ' An empty list adds no filter, so links for all fields are requested.
        If UserDefinedFieldList.Count > 0 Then
            strFilter = "&filters=UserDefinedFieldID,in,(" & ConvertUserDefinedFieldsListToString(UserDefinedFieldList) & ")"
        End If

        restCommand = "/UserDefinedFields?embeds=ProspectUserDefinedFieldLink&fields=UserDefinedFieldID,Name,ProspectUserDefinedFieldLink(ProspectUserDefinedFieldLinkID,ProspectUserDefinedFieldID,TenantUserDefinedFieldID,IsSynchronized)" & strFilter
        apiResponse = rmAPI.GetRentManagerData(RestURL, APIToken, restCommand)
        rspData.ProcessRMAPIError(apiResponse, False)

        Return rspData
    End Function

    ''' <summary>
    ''' Mirrors the nested link fields requested in
    ''' GetUserDefinedFieldProspectLinkForUserDefinedFieldList.
    ''' </summary>
    Public Class ProspectUserDefinedFieldLinkModel
        Public Property ProspectUserDefinedFieldLinkID As Integer
        Public Property ProspectUserDefinedFieldID As Integer
        Public Property TenantUserDefinedFieldID As Integer
        Public Property IsSynchronized As Boolean
    End Class

    ''' <summary>
    ''' Holds one stored value of a field for a parent record; the brackets let Property serve as a
    ''' member name despite being a keyword.
    ''' </summary>
    Public Class UserDefinedValue

        Public Property UserDefinedFieldID As Integer
        Public Property UserDefinedValueID As Integer
        Public Property ParentID As Integer
        Public Property Name As String
        Public Property Value As String
        Public Property [Property] As Properties
        Public Property Tenant As Tenants
        Public Property Unit As Units
        Public Property Contact As Contact
    End Class

    ''' <summary>
    ''' Filter input for GetUserDefinedFields; a null or empty ParentType means no filter.
    ''' </summary>
    Public Class GetUserDefinedFieldParams
        Public Property ParentType As String

    End Class

    ''' <summary>
    ''' Carries property IDs, field IDs and a flag for whether property details are included.
    ''' </summary>
    Public Class GetUserDefinedValueParms
        Public Property PropertyIDs As List(Of Integer)
        Public Property UserDefinedFieldIDs As List(Of Integer)
        Public Property IncludePropertyInfo As Boolean
    End Class

    ''' <summary>
    ''' Filter must not be Nothing, because its ParentType is read right away.
    ''' </summary>
    Public Function GetUserDefinedFields(RestURL As String, APIToken As String, Filter As GetUserDefinedFieldParams) As PFDataResponse(Of UserDefinedFields)
        Dim strFilterExpression As String = String.Empty

        If Not Filter.ParentType Is Nothing Then
            If Filter.ParentType.Length > 0 Then
                ' For ParentType "Tenant" this produces "ParentType,eq,Tenant;", and the trailing
                ' semicolon is trimmed below.
                strFilterExpression += "ParentType,eq," & Filter.ParentType & ";"
            End If
        End If
        Dim strExpression As String = strFilterExpression.TrimEnd(";"c)

        ' The trailing comma makes it easy to append fields; TrimEnd removes it before use.
        Dim strFieldLIst As String = "UserDefinedFieldID,SortOrder,Name,FieldType,ParentType,ComboList,DefaultValue,IsRequired,PrecisionValue,"
        strFieldLIst = strFieldLIst.TrimEnd(","c)

        Dim strRestCommand As String = "/UserDefinedFields/Search"
        ' The filter, field list and paging values go in the body of a POST to the search path
        ' rather than in the query string.
        Dim GetOptions As New RentManagerAPIHelper.GetOptionsModel() With {
                .Embeds = "",
                .FilterExpression = strExpression,
                .Fields = strFieldLIst,
                .PageNumber = -1,
                .PageSize = -1
            }

        Dim rmAPI As New RentManagerAPIHelper
        ' The generic call returns a response already typed as UserDefinedFields, unlike the raw
        ' responses of the other queries.
        Return rmAPI.PostRentManagerData(Of UserDefinedFields)(RestURL, APIToken, strRestCommand, GetOptions)
    End Function
End Class
