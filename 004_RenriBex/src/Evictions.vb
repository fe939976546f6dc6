' Models an eviction record and wraps the remote API calls that read and annotate evictions.
' GetEvictions turns a GetEvictionsParms into a semicolon-separated filter expression, a field
' list and an embed list, and posts them to the search endpoint. When the workflow stage is
' embedded, it then does a second lookup to attach letter template names. The two listing
' functions hand their arguments to listing classes that return a table plus field definitions.
' The user-defined field methods read eviction field definitions and values.
' AddEvictionHistoryNotes checks that every attachment targets one eviction before handing them to
' a note helper.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Alvinex.Core.BlobStorage
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Evictions
    ''' <summary>
    ''' this is the ID for the Eviction.  This is a unique ID for each record.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EvictionID As Integer
    Public Property CustomerID As Integer
    Public Property EvictionReasonID As Integer
    Public Property EvictionWorkFlowID As Integer
    Public Property CurrentStageID As Integer
    ''' <summary>
    ''' Nullable because any of these dates may be absent on a record; GetEvictions filters only on
    ''' StartDate and CurrentStageStartDate.
    ''' </summary>
    Public Property StartDate As Date?
    Public Property CurrentStageStartDate As Date?
    Public Property NoticeDate As Date?
    Public Property DateSentToAttorney As Date?
    Public Property EvictionFiledDate As Date?
    Public Property CourtDate As Date?
    Public Property VacateDate As Date?
    Public Property WritDate As Date?
    Public Property LockoutDate As Date?
    Public Property CloseDate As Date?
    Public Property CaseNumber As String
    Public Property JudgementAmount As Decimal
    Public Property EvictionOutcomeID As Integer
    ''' <summary>
    ''' Tenant, EvictionReason and UserDefinedValues are requested from the API only when the
    ''' matching Include flag in GetEvictionsParms is set, so otherwise expect Nothing here.
    ''' </summary>
    Public Property Tenant As Tenants
    Public Property EvictionReason As EvictionReasons
    Public Property EvictionWorkflowStage As EvictionWorkflowStage
    Public Property UserDefinedValues() As List(Of UserDefinedFields.UserDefinedValue)


    ''' <summary>
    ''' Search criteria for GetEvictions; a Nothing or empty ID list adds no filter for that column,
    ''' and a date left at Date.MinValue adds no bound.
    ''' </summary>
    Public Class GetEvictionsParms
        Public Property EvictionIDs As List(Of Integer)
        Public Property EvictionReasonIDs As List(Of Integer)

        ''' <summary>
        ''' Gates only the StartDate bounds; the CurrentStageStartDate bounds are applied whenever
        ''' they differ from Date.MinValue, whatever this flag says.
        ''' </summary>
        Public Property IsDateRangeFilterEnabled As Boolean = False
        Public Property FromStartDate As Date = Date.MinValue
        Public Property ToStartDate As Date = Date.MinValue

        Public Property FromCurrentStageStartDate As Date = Date.MinValue
        Public Property ToCurrentStageStartDate As Date = Date.MinValue

        Public Property IncludeTenant As Boolean
        Public Property IncludeEvictionReason As Boolean
        Public Property IncludeEvictionWorkflowStage As Boolean
        Public Property IncludeUserDefinedValues As Boolean
    End Class

    ''' <summary>
    ''' Returns the listing table paired with a dictionary of field definitions, both built by
    ''' EvictionContactListing; the optional contact settings are passed through unchanged.
    ''' </summary>
    Public Function GetEvictionContactsForProperties(RestURL As String, APIToken As String,
    Parms As GetEvictionsParms, PropertyIDs As IList(Of Properties), AddressTypeID As Integer,
    IncludeUDFs As IList(Of UdfListingHelper.UdfColMapKey), Optional ContactTypeID As Integer = -1,
    Optional UseContactAddress As Boolean = True,
    Optional ContactEnvelopOption As ContactEnvelopOption = RenriBex.ContactEnvelopOption.Separate) _
    As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))
        Dim listing = New EvictionContactListing(RestURL, APIToken, PropertyIDs, AddressTypeID, ContactTypeID, UseContactAddress, ContactEnvelopOption)
        Return listing.GetEvictions(Parms, IncludeUDFs)
    End Function

    ''' <summary>
    ''' Same shape of result as the contact variant, but built by EvictionListing without contact
    ''' type, address or envelope options.
    ''' </summary>
    Public Function GetEvictionsForProperties(RestURL As String, APIToken As String, Parms As GetEvictionsParms, PropertyIDs As IList(Of Properties), AddressTypeID As Integer, IncludeUDFs As IList(Of UdfListingHelper.UdfColMapKey)) As Tuple(Of DataTable, Dictionary(Of String, UserDefinedFields))
        Dim listing = New EvictionListing(RestURL, APIToken, PropertyIDs, AddressTypeID)
        Return listing.GetEvictions(Parms, IncludeUDFs)
    End Function

    ''' <summary>
    ''' Returns data about one or more Evictions.  If no ID is provided in Parms.EvictionIDs, returns every Eviction.
    ''' </summary>
    ''' <returns>PFDataResponse with ValueList containing List of Evictions with matching search criteria.</returns>
    Public Function GetEvictions(RestURL As String, APIToken As String, Parms As GetEvictionsParms) As PFDataResponse(Of Evictions)
        ' IDs 3 and 7 give "EvictionID,in,(3,7);"; each clause ends in a semicolon so the clauses
        ' can simply be concatenated below.
        Dim idFilter = String.Empty
        If Parms.EvictionIDs IsNot Nothing AndAlso Parms.EvictionIDs.Count > 0 Then
            idFilter = $"EvictionID,in,({String.Join(",", Parms.EvictionIDs.Select(Function(x) x.ToString).ToArray)});"
        End If

        Dim reasonFilter = String.Empty
        If Parms.EvictionReasonIDs IsNot Nothing AndAlso Parms.EvictionReasonIDs.Count > 0 Then
            reasonFilter = $"EvictionReasonID,in,({String.Join(",", Parms.EvictionReasonIDs.Select(Function(x) x.ToString).ToArray)});"
        End If


        Dim fromStartDateFilter As String = Nothing
        Dim toStartDateFilter As String = Nothing
        Dim fromCurrentStageStartDateFilter As String = Nothing
        Dim toCurrentStageStartDateFilter As String = Nothing
        If Parms.IsDateRangeFilterEnabled Then
            If Parms.FromStartDate <> Date.MinValue Then
                fromStartDateFilter = $"StartDate,ge,{Parms.FromStartDate.ToString("yyyy-MM-dd")};"
            End If
            If Parms.ToStartDate <> Date.MinValue Then
                ' The upper bound is exclusive and pushed one day forward, so a ToStartDate of day
                ' D becomes "StartDate,lt,D+1" and records starting at any time on day D still
                ' match.
                toStartDateFilter = $"StartDate,lt,{Parms.ToStartDate.AddDays(1).ToString("yyyy-MM-dd")};"
            End If
        End If

        ' Not inside the IsDateRangeFilterEnabled check, so these bounds take effect on their own.
        If Parms.FromCurrentStageStartDate <> Date.MinValue Then
            fromCurrentStageStartDateFilter = $"CurrentStageStartDate,ge,{Parms.FromCurrentStageStartDate.ToString("yyyy-MM-dd")};"
        End If

        If Parms.ToCurrentStageStartDate <> Date.MinValue Then
            toCurrentStageStartDateFilter = $"CurrentStageStartDate,lt,{Parms.ToCurrentStageStartDate.AddDays(1).ToString("yyyy-MM-dd")};"
        End If

        ' Nothing values interpolate as empty text, and TrimEnd drops the last semicolon; with no
        ' criteria at all the filter is empty and every eviction is returned.
        Dim filter = $"{idFilter}{reasonFilter}{fromStartDateFilter}{toStartDateFilter}{fromCurrentStageStartDateFilter}{toCurrentStageStartDateFilter}".TrimEnd(";")
        ' The workflow stage columns are always listed, while the optional groups are added with a
        ' trailing comma that the TrimEnd below removes; EvictionReason uses dotted column names
        ' instead of a parenthesised group.
        Dim fields As String = "EvictionID,CustomerID,EvictionReasonID,EvictionWorkFlowID,CurrentStageID,StartDate,CurrentStageStartDate,NoticeDate,DateSentToAttorney,EvictionFiledDate,CourtDate,VacateDate,WritDate,LockoutDate,CloseDate,CaseNumber,JudgementAmount,EvictionOutcomeID," &
                            "EvictionWorkflowStage(EvictionWorkflowStageID,EvictionWorkflowID,Name,Instructions,LetterTemplateID)," &
                            $"{If(Parms.IncludeTenant, "Tenant(TenantID,TenantDisplayID,Name,FirstName,LastName,ColorID,Status,LastNameFirstName),", String.Empty)}" &
                            $"{If(Parms.IncludeEvictionReason, "EvictionReason.Name,EvictionReason.Description,", String.Empty)}" &
                            $"{If(Parms.IncludeUserDefinedValues, "UserDefinedValues(UserDefinedValueID,UserDefinedFieldID,EvictionID,ParentID,Name,Value),", String.Empty)}"
        fields = fields.TrimEnd(",")

        ' Mirrors the Include flags; the workflow stage is embedded only when
        ' IncludeEvictionWorkflowStage is set, even though its columns are always listed above.
        Dim embeds As String = $"{If(Parms.IncludeTenant, "Tenant,", String.Empty)}" &
                                $"{If(Parms.IncludeEvictionReason, "EvictionReason,", String.Empty)}" &
                                $"{If(Parms.IncludeEvictionWorkflowStage, "EvictionWorkflowStage,", String.Empty)}" &
                                $"{If(Parms.IncludeUserDefinedValues, "UserDefinedValues,", String.Empty)}"
        embeds = embeds.TrimEnd(",")

        Dim endpoint As String = $"/Evictions/Search"
        Dim filterModel As New RentManagerAPIHelper.GetOptionsModel With {.Embeds = embeds, .FilterExpression = filter, .Fields = fields, .PageNumber = -1, .PageSize = -1}
        Dim rmAPIHelper As New RentManagerAPIHelper
        Dim dataResponse = rmAPIHelper.PostRentManagerData(Of Evictions)(RestURL, APIToken, endpoint, filterModel)
        ' Replaces a missing list with an empty one so the loop below and callers can iterate
        ' without a null check.
        If dataResponse.ValueList Is Nothing Then
            dataResponse.ValueList = New List(Of Evictions)()
        End If

        ' Fetches the enabled tenant letter templates once, then matches each stage's
        ' LetterTemplateID against them instead of calling the API per eviction.
        If Parms.IncludeEvictionWorkflowStage Then
            Dim letterType = Letters.LetterTemplateTypes.LetterTemplateTypeTenant
            Dim letterClass As New Letters
            Dim letterTable As DataTable = letterClass.GetEnabledLetters(RestURL, APIToken, letterType)
            For Each evictionItem In dataResponse.ValueList
                If evictionItem.EvictionWorkflowStage IsNot Nothing Then
                    Dim letterRow = letterTable.AsEnumerable.FirstOrDefault(Function(row) row.Field(Of Integer)("LetterTemplateID") = evictionItem.EvictionWorkflowStage.LetterTemplateID)
                    ' "NONE" marks a stage whose LetterTemplateID matches no row in the enabled
                    ' letter table.
                    evictionItem.EvictionWorkflowStage.LetterTemplateName = If(letterRow IsNot Nothing, letterRow.Field(Of String)("Name"), "NONE")
                End If
            Next
        End If

        Return dataResponse
    End Function

    ''' <summary>
    ''' Projects each row of the eviction field table into a UserDefinedFields object; IsRequired,
    ''' PrecisionValue and SortOrder are read as nullable so empty cells stay Nothing.
    ''' </summary>
    Public Function GetUserDefinedFieldList(RestURL As String, APIToken As String) As IList(Of UserDefinedFields)
        Return GetUserDefinedFields(RestURL, APIToken).AsEnumerable.Select(Function(x) New UserDefinedFields() With {
                .UserDefinedFieldID = x.Field(Of Integer)("UserDefinedFieldID"),
                .Name = x.Field(Of String)("Name"),
                .IsRequired = x.Field(Of Boolean?)("IsRequired"),
                .FieldType = x.Field(Of String)("FieldType"),
                .ComboList = x.Field(Of String)("ComboList"),
                .DefaultValue = x.Field(Of String)("DefaultValue"),
                .PrecisionValue = x.Field(Of Integer?)("PrecisionValue"),
                .SortOrder = x.Field(Of Integer?)("SortOrder")
            }).ToList
    End Function

    Public Function GetUserDefinedFields(RestURL As String, APIToken As String) As DataTable
        Dim udf As New UserDefinedFields
        ' ParentType "Eviction" limits the definitions to those attached to evictions.
        Dim parameters = New UserDefinedFields.GetUserDefinedFieldParams With {.ParentType = "Eviction"}
        Dim udfResponse = udf.GetUserDefinedFields(RestURL, APIToken, parameters)
        Return udf.CreateUserDefinedFieldDatatable(udfResponse)
    End Function

    ''' <summary>
    ''' Returns the matching values as one flat JSON array in ReturnDataAsJSON; both lists must be
    ''' non-null, and if either is empty the fresh, unfilled response is returned without calling
    ''' the API.
    ''' </summary>
    Public Function GetUserDefinedValues(RestURL As String, APIToken As String, EvictionsIDs As List(Of Evictions), UserDefinedFieldIDs As List(Of UserDefinedFields)) As PFDataResponse
        Dim helper = New RentManagerAPIHelper
        Dim response As PFDataResponse = New PFDataResponse()
        Dim endpoint As String
        Dim rmAPIResponse As RMAPIResponse
        Dim returnDataTable As DataTable = New DataTable

        If EvictionsIDs.Count <= 0 Or UserDefinedFieldIDs.Count <= 0 Then
            Return response
        End If

        ' Evictions 5 and 9 give
        ' "EvictionID,in,(5,9);UserDefinedValues.UserDefinedFieldID,in,(...)", the second list
        ' being built by ConvertUserDefinedFieldsListToString.
        Dim filter As String = $"EvictionID,in,({String.Join(",", EvictionsIDs.Select(Function(e) e.EvictionID).ToList)});" &
                               $"UserDefinedValues.UserDefinedFieldID,in,({UserDefinedFields.ConvertUserDefinedFieldsListToString(UserDefinedFieldIDs)})"
        ' Unlike GetEvictions, this uses a GET with the filter and embed placed in the query
        ' string.
        endpoint = $"/Evictions?embeds=UserDefinedValues&filters={filter}"

        rmAPIResponse = helper.GetRentManagerData(RestURL, APIToken, endpoint)
        ' The check below relies on the ReturnCode and ReturnDataAsJSON this call leaves on the
        ' response.
        response.ProcessRMAPIError(rmAPIResponse, False)

        If response.ReturnCode = PFDataReturnCodes.Success AndAlso Not String.IsNullOrEmpty(response.ReturnDataAsJSON) Then
            Dim parent As JArray = JArray.Parse(response.ReturnDataAsJSON)
            ' Each eviction object carries its own UserDefinedValues array; these are collected so
            ' the per-eviction nesting can be removed.
            Dim subArrays As IEnumerable(Of JArray) = parent.[Select](Function(x) x.Value(Of JArray)("UserDefinedValues"))
            Dim mergedUDVArray As JArray = New JArray()
            For Each childArray As JArray In subArrays
                ' Merge with default settings appends the child items, so the result is one array
                ' holding the values of all evictions in order.
                mergedUDVArray.Merge(childArray)
            Next
            response.ReturnDataAsJSON = JsonConvert.SerializeObject(mergedUDVArray)
            Return response
        End If
        ' On an error code or empty data, the response is returned as ProcessRMAPIError left it.
        Return response
    End Function

    Public Async Function AddEvictionHistoryNotes(BlobService As IBlobService, RestURL As String, APIToken As String, historyNoteAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
        ' Validate input and ensure all attachments belong to the same eviction
        Dim evictionID As Integer

        ' A Nothing or empty list yields an empty result and makes no API call.
        If historyNoteAttachments Is Nothing OrElse Not historyNoteAttachments.Any Then
            Return New List(Of HistoryAttachmentResult)
        End If

        ' The first attachment's ParentID becomes the eviction ID in the endpoint, so any
        ' attachment with a different ParentID is rejected before any upload.
        evictionID = historyNoteAttachments.First.ParentID
        If historyNoteAttachments.Any(Function(a) a.ParentID <> evictionID) Then
            Throw New ArgumentException("All attachments must belong to the same violation")
        End If

        ' Process all files and notes in batches
        Dim noteHelper As New RentManagerAttachNotesToHistory(BlobService, RestURL, APIToken,
                                                          $"/Evictions/{evictionID}/HistoryNotes?embeds=HistoryAttachments,HistoryAttachments.File",
                                                          historyNoteAttachments)

        ' Awaits the helper, whose results are returned unchanged to the caller.
        Return Await noteHelper.AddNotesToHistory()
    End Function


End Class
