' Reads and runs Rent Manager letter templates through RentManagerAPIHelper, one request per call.
' The list lookups turn the JSON results into DataTables sorted by SortOrder, using either typed
' results from GetRentManagerData(Of T) or raw JSON parsed with JArray. The other methods return a
' single ID or type, post recipients in parallel batches, or retry a merge until it succeeds. Each
' method creates its own helper and PFDataResponse. ProcessRMAPIError sets ReturnCode, and parsing
' happens only when that code is 0 and the body is not empty, so a failed call yields an empty
' result rather than an exception.
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Http
Imports System.Threading.Tasks


Public Class Letters
    ''' <summary>
    ''' Maximum number of attempts in the merge retry loops. Each loop always makes at least one
    ''' call and stops early on the first call that returns ReturnCode 0.
    ''' </summary>
    Private Const NumberOfTriesToMergeLetter = 20

    ''' <summary>
    ''' These values are sent to the API as integers through Convert.ToInt32. The combined value
    ''' 65537 equals Violation (65536) plus Tenant (1).
    ''' </summary>
    Enum LetterTemplateTypes
        LetterTemplateTypeTenant = 1
        LetterTemplateTypeOwner = 2
        LetterTemplateTypeUnit = 8
        LetterTemplateTypeProspect = 16
        LetterTemplateTypeProperty = 64
        LetterTemplateTypeServiceIssue = 4096
        LetterTemplateTypeViolation = 65536
        LetterTemplateTypeTenantAndViolation = 65537

    End Enum
    Enum LetterTemplateTypeString
        Customer
        Violation

    End Enum


    ''' <summary>
    ''' Target type for typed deserialization in GetLetters and GetEnabledLetters. SortOrder is
    ''' nullable so that a template with no sort order stays Nothing instead of becoming 0.
    ''' </summary>
    Friend Class LetterForGetLetters

        Public Property LetterTemplateID As Integer
        Public Property LetterTemplateType As String
        Public Property Name As String
        Public Property Description As String
        Public Property SortOrder As Integer?

    End Class

    ''' <summary>
    ''' Fetches all templates of one type and copies them into a five-column table. If ValueList is
    ''' Nothing, the result is an empty table that still has the full column schema.
    ''' </summary>
    Public Function GetLetters(RestURL As String, APIToken As String, LetterTemplateType As LetterTemplateTypes) As DataTable

        Dim RentManagerAPI As New RentManagerAPIHelper
        Dim Endpoint As String
        Dim RMAPIResult As PFDataResponse(Of LetterForGetLetters) = New PFDataResponse(Of LetterForGetLetters)

        Dim ReturnedLetters As New DataTable

        ' The enum becomes its numeric value in the filter. For example, LetterTemplateTypeOwner
        ' produces
        ' "/LetterTemplates?filters=LetterTemplateType,eq,2&fields=Description,LetterTemplateID,Name,SortOrder".
        Endpoint = "/LetterTemplates?filters=LetterTemplateType,eq," & Convert.ToInt32(LetterTemplateType).ToString & "&fields=Description,LetterTemplateID,Name,SortOrder"


        RMAPIResult = RentManagerAPI.GetRentManagerData(Of LetterForGetLetters)(RestURL, APIToken, Endpoint)

        ReturnedLetters.Columns.Add("LetterTemplateID", Type.GetType("System.Int32"))
        ReturnedLetters.Columns.Add("LetterTemplateType", Type.GetType("System.String"))
        ReturnedLetters.Columns.Add("Name", Type.GetType("System.String"))
        ReturnedLetters.Columns.Add("Description", Type.GetType("System.String"))
        ReturnedLetters.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        If RMAPIResult.ValueList IsNot Nothing Then

            For Each JT In RMAPIResult.ValueList

                Dim NewRow As DataRow
                NewRow = ReturnedLetters.NewRow

                NewRow.Item("LetterTemplateID") = JT.LetterTemplateID
                NewRow.Item("LetterTemplateType") = JT.LetterTemplateType
                NewRow.Item("Name") = JT.Name
                NewRow.Item("Description") = JT.Description
                ' A DataRow will not accept Nothing for an Int32 column, so a missing SortOrder is
                ' coalesced to DBNull.Value.
                NewRow("SortOrder") = If(JT.SortOrder, DBNull.Value)

                ReturnedLetters.Rows.Add(NewRow)

            Next

        End If

        ' DataView sorts ascending, and rows whose SortOrder is DBNull come before numbered rows.
        ' ToTable returns a new table in that order rather than the unsorted one.
        Return New DataView(ReturnedLetters) With {.Sort = "SortOrder"}.ToTable()

    End Function

    ''' <summary>
    ''' Works like GetLetters but queries the /Current/LetterTemplates route. Its table has four
    ''' columns and no LetterTemplateType column.
    ''' </summary>
    Public Function GetEnabledLetters(RestURL As String, APIToken As String, LetterTemplateType As LetterTemplateTypes) As DataTable


        Dim RentManagerAPI As New RentManagerAPIHelper
        Dim Endpoint As String
        Dim RMAPIResult As PFDataResponse(Of LetterForGetLetters) = New PFDataResponse(Of LetterForGetLetters)

        Dim ReturnedLetters As New DataTable

        Endpoint = "/Current/LetterTemplates?filters=LetterTemplateType,eq," & Convert.ToInt32(LetterTemplateType).ToString & "&fields=Description,LetterTemplateID,Name,SortOrder"


        RMAPIResult = RentManagerAPI.GetRentManagerData(Of LetterForGetLetters)(RestURL, APIToken, Endpoint)

        ReturnedLetters.Columns.Add("LetterTemplateID", Type.GetType("System.Int32"))
        ReturnedLetters.Columns.Add("Name", Type.GetType("System.String"))
        ReturnedLetters.Columns.Add("Description", Type.GetType("System.String"))
        ReturnedLetters.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        If RMAPIResult.ValueList IsNot Nothing Then

            For Each JT In RMAPIResult.ValueList

                Dim NewRow As DataRow
                NewRow = ReturnedLetters.NewRow

                NewRow.Item("LetterTemplateID") = JT.LetterTemplateID
                NewRow.Item("Name") = JT.Name
                NewRow.Item("Description") = JT.Description
                NewRow("SortOrder") = If(JT.SortOrder, DBNull.Value)

                ReturnedLetters.Rows.Add(NewRow)

            Next

        End If

        Return New DataView(ReturnedLetters) With {.Sort = "SortOrder"}.ToTable()


    End Function

    ''' <summary>
    ''' LetterIDList is inserted verbatim inside the parentheses of an "in" filter. It should
    ''' therefore be comma-separated IDs: "3,7,12" gives "filters=LetterTemplateID,in,(3,7,12)".
    ''' This method parses the raw JSON itself instead of using the typed call.
    ''' </summary>
    Public Function GetLettersForList(RestURL As String, APIToken As String, LetterIDList As String) As DataTable

        Dim RentManagerAPI As New RentManagerAPIHelper
        Dim RM_API_Response As New PFDataResponse
        Dim endpoint As String
        Dim RMAPIOutput As RMAPIResponse

        Dim ReturnTable As New DataTable

        endpoint = "/LetterTemplates?filters=LetterTemplateID,in,(" + LetterIDList + ")&fields=Description,LetterTemplateID,LetterTemplateType,Name,SortOrder"

        RMAPIOutput = RentManagerAPI.GetRentManagerData(RestURL, APIToken, endpoint)

        RM_API_Response.ProcessRMAPIError(RMAPIOutput, False)

        ReturnTable.Columns.Add("LetterTemplateID", Type.GetType("System.Int32"))
        ReturnTable.Columns.Add("Name", Type.GetType("System.String"))
        ReturnTable.Columns.Add("Description", Type.GetType("System.String"))
        ReturnTable.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        '   Variable to catch returned JSON in
        Dim RMAPIJsonArray As JArray
        Dim NewRow As DataRow


        ' If the call failed or the body is empty, no parsing happens and the empty table with its
        ' schema is still sorted and returned.
        If RM_API_Response.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIOutput.ReturnData) Then

            RMAPIJsonArray = JArray.Parse(RMAPIOutput.ReturnData)

            For Each LetterJO As JObject In RMAPIJsonArray

                NewRow = ReturnTable.NewRow
                ' The JToken values are written straight into the row. LetterTemplateType is
                ' requested in the fields list, but no column receives it.
                NewRow.Item("LetterTemplateID") = LetterJO.Item("LetterTemplateID")
                NewRow.Item("Name") = LetterJO.Item("Name")
                NewRow.Item("Description") = LetterJO.Item("Description")
                NewRow.Item("SortOrder") = LetterJO.Item("SortOrder")
                ReturnTable.Rows.Add(NewRow)

            Next

        End If

        Return New DataView(ReturnTable) With {.Sort = "SortOrder"}.ToTable()

    End Function
    ''' <summary>
    ''' Only spaces are escaped to %20; every other character in the name goes into the query
    ''' unchanged, so "Late Notice" becomes "Name,eq,Late%20Notice".
    ''' </summary>
    Public Function GetLetterIDForLetterName(RestURL As String, APIToken As String, LetterName As String) As PFDataResponse
        Dim RentManagerAPIHelper As New RentManagerAPIHelper
        Dim endpoint As String
        Dim ReturnLetterID As Integer
        Dim ReturnLetterAPIResult As RMAPIResponse
        Dim PFDataResponse As New PFDataResponse
        LetterName = Replace(LetterName, " ", "%20")
        endpoint = "/LetterTemplates?filters=Name,eq," + LetterName

        ReturnLetterAPIResult = RentManagerAPIHelper.GetRentManagerData(RestURL, APIToken, endpoint)
        PFDataResponse.ProcessRMAPIError(ReturnLetterAPIResult, False)

        '   Variable to catch returned JSON in
        Dim RMAPIJsonArray As JArray
        ' With several matches the loop leaves the last ID in ReturnLetterID. With no match, or a
        ' failed call, ReturnDataAsInteger stays 0, the Integer default, and ReturnCode tells the
        ' caller which case occurred.
        If PFDataResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(ReturnLetterAPIResult.ReturnData) Then
            RMAPIJsonArray = JArray.Parse(ReturnLetterAPIResult.ReturnData)
            For Each Letter In RMAPIJsonArray
                ReturnLetterID = Letter.Item("LetterTemplateID")
            Next
        End If

        PFDataResponse.ReturnDataAsInteger = ReturnLetterID

        GetLetterIDForLetterName = PFDataResponse

    End Function
    ''' <summary>
    ''' Go to the Rent Manager API and get the LetterTemplateType based on the passed ID
    ''' </summary>
    ''' <param name="RestURL"></param>
    ''' <param name="APIToken"></param>
    ''' <param name="LetterTemplateID">ID of the template we are trying to match</param>
    ''' <returns>String representation of the template</returns>
    Public Shared Function GetLetterTemplateType(ByVal RestURL As String, ByVal APIToken As String, ByVal LetterTemplateID As Integer) As String

        Dim RMAPIHelper As New RentManagerAPIHelper
        ' String.Format puts the integer ID into the filter, for example 42 gives
        ' "/LetterTemplates?filters=LetterTemplateID,eq,42". The method returns String.Empty
        ' unless the call succeeds and at least one row comes back, and it reads only the first
        ' row.
        Dim Endpoint As String = String.Format("/LetterTemplates?filters=LetterTemplateID,eq,{0}", LetterTemplateID)
        Dim LetterResponse As New PFDataResponse
        Dim RMAPIResult As RMAPIResponse
        Dim ReturnLetterTemplateType As String = String.Empty

        RMAPIResult = RMAPIHelper.GetRentManagerData(RestURL, APIToken, Endpoint)

        LetterResponse.ProcessRMAPIError(RMAPIResult, False)

        If LetterResponse.ReturnCode = 0 AndAlso Not String.IsNullOrEmpty(RMAPIResult.ReturnData) Then
            Dim RMAPIJsonArray As JArray = JArray.Parse(RMAPIResult.ReturnData)
            If RMAPIJsonArray.Count > 0 Then
                ReturnLetterTemplateType = RMAPIJsonArray(0)("LetterTemplateType").ToString
            End If

        End If

        Return ReturnLetterTemplateType

    End Function
    ''' <summary>
    ''' The PDF stream return type is rejected before the recipients are checked. For any other
    ''' return type, one POST is sent per batch of batchSize recipients, with up to
    ''' maxDegreeOfParallelism batches in flight, and one PFDataResponse is collected per batch.
    ''' </summary>
    Public Function RunLetterTemplates(Of TRecipient)(RestURL As String, APIToken As String, Recipients As IEnumerable(Of TRecipient), LetterTemplateID As Integer, ReturnType As RentManagerAPIHelper.GetOptionsReturnType, SendMailTransactionLogID As Guid, Optional batchSize As Integer = 25, Optional maxDegreeOfParallelism As Integer = 5, Optional logger As Microsoft.Extensions.Logging.ILogger = Nothing, Optional LetterTemplateType As String = Nothing) As IList(Of PFDataResponse)

        '  Procedure sends a single letter to multiple recipients in batches
        If logger Is Nothing Then logger = Microsoft.Extensions.Logging.Abstractions.NullLogger.Instance

        ' A ConcurrentBag is used because the batch lambdas add to it from several threads at
        ' once. As a result, the returned list is not in batch order.
        Dim ConcurrentPFResults As New ConcurrentBag(Of PFDataResponse)

        Select Case ReturnType
            Case RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFStream

                Throw New NotSupportedException("Streams are not supported by RunLetterTemplate")

            Case Else

                ' A null or empty Recipients throws ArgumentException before any request is made.
                ' Any() enumerates only the first element, but the sequence is enumerated again
                ' when it is batched.
                If Recipients Is Nothing OrElse Not Recipients.Any Then Throw New ArgumentException("Cannot be null or empty", NameOf(Recipients))
                ' convert to string if its an enum
                Dim rentManagerAPI As New RentManagerAPIHelper

                Dim ReturnTypeString = rentManagerAPI.GetOptionsReturnTypeAsString(ReturnType)
                ' Built once and shared by all batches. For template 42, the endpoint is
                ' "/LetterTemplates/42/RunLetterTemplates?GetOptions=" followed by the return-type
                ' string.
                Dim runLetterTemplateEndpoint = String.Concat("/LetterTemplates/", LetterTemplateID.ToString, "/RunLetterTemplates?GetOptions=", ReturnTypeString)

                Parallel.ForEach(Recipients.Batch(batchSize),
                                 New ParallelOptions With {.MaxDegreeOfParallelism = maxDegreeOfParallelism},
                                 Sub(batchRecipients As IEnumerable(Of TRecipient), state As ParallelLoopState, index As Integer)


                                     Dim RunTheReport As New PFDataResponse
                                     ' The body carries -1 for LetterTemplateID because the
                                     ' template is already named in the URL. MetaTag joins the
                                     ' transaction GUID and the batch index, so batches 0 and 1
                                     ' are tagged "<guid>-0" and "<guid>-1".
                                     Dim RunLetterTemplateRequestBody As New RunLetterTemplateBody With {
                                         .LetterTemplateID = -1,
                                         .MetaTag = String.Concat(SendMailTransactionLogID.ToString, "-", index)
                                     }

                                     ' The recipients are late-bound as Object. Every TRecipient
                                     ' must therefore expose LetterRecipientID and, for
                                     ' violations, RecipientInfo.AlternateEntityID at run time;
                                     ' otherwise the lambda throws when the member is missing.
                                     If LetterTemplateType IsNot Nothing AndAlso LetterTemplateType = "Violation" Then
                                         ' For violations, AlternateEntityID is used when it is
                                         ' set and non-zero, and LetterRecipientID is used
                                         ' otherwise. For example, with AlternateEntityID 88 and
                                         ' LetterRecipientID 15 the key is 88; with
                                         ' AlternateEntityID 0 it is 15.
                                         RunLetterTemplateRequestBody.EntityKeyIDs = batchRecipients.Select(Function(x As Object) If(x.RecipientInfo.AlternateEntityID Is Nothing OrElse x.RecipientInfo.AlternateEntityID = 0, CInt(x.LetterRecipientID), CInt(x.RecipientInfo.AlternateEntityID))).ToList
                                     Else
                                         RunLetterTemplateRequestBody.EntityKeyIDs = batchRecipients.Select(Function(x As Object) CInt(x.LetterRecipientID)).ToList
                                     End If

                                     Dim postData = Newtonsoft.Json.JsonConvert.SerializeObject(RunLetterTemplateRequestBody)
                                     Dim returnAPIData As RMAPIResponse
                                     ' logger is never Nothing at this point, because it was
                                     ' replaced with NullLogger at the start of the method.
                                     returnAPIData = rentManagerAPI.PostRentManagerData(RestURL, APIToken, runLetterTemplateEndpoint, postData, logger)

                                     ' Each batch's result is processed on its own. A failed batch
                                     ' does not stop the others; its error code simply appears
                                     ' among the returned responses.
                                     RunTheReport.ProcessRMAPIError(returnAPIData, False)

                                     ConcurrentPFResults.Add(RunTheReport)

                                 End Sub)

        End Select

        Return ConcurrentPFResults.ToList

    End Function
    ''' <summary>
    ''' Send a list of recipients and a letter ID to the Rent Manager API. Rent Manager API returns the merged data
    ''' from the recipient list being passed in and the template ID being passed in
    ''' </summary>
    ''' <param name="RestURL">Base URL of the Rent Manager API</param>
    ''' <param name="APIToken">API token used to authenticate the call</param>
    ''' <param name="Recipients">List of recipients we want to merge the letter for</param>
    ''' <param name="LetterTemplateID">Template we are going to send</param>
    ''' <param name="ReturnType">How we want the data returned - PDF or JSON</param>
    ''' <returns>Data returned from the call</returns>
    Public Function GetMergedLetter(RestURL As String, APIToken As String, Recipients As List(Of LetterRecipients), LetterTemplateID As Integer, ReturnType As RentManagerAPIHelper.GetOptionsReturnType) As PFDataResponse
        ' Create a comma delimited string of recipients to merge the letter for

        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim Endpoint As String
        Dim ReturnTypeString As String
        Dim RecipientsAsCommaDelimitedString As String
        Dim RMAPIResponse As RMAPIResponse
        Dim PFDataResponse As New PFDataResponse

        ReturnTypeString = RMAPIHelper.GetOptionsReturnTypeAsString(ReturnType)
        ' The recipient IDs become a comma list in the query string, so IDs 5 and 9 give
        ' "recipientIDs=5,9". An empty list leaves the parameter empty.
        RecipientsAsCommaDelimitedString = String.Join(",", Recipients.Select(Function(x) x.LetterRecipientID))
        Endpoint = "/LetterTemplates/" + LetterTemplateID.ToString + "/MergeLetterTemplate?GetOptions=" + ReturnTypeString + "&recipientIDs=" + RecipientsAsCommaDelimitedString
        Dim forLoopCounter As Integer = 0
        ' Do...Loop Until always runs at least once and retries until success or
        ' NumberOfTriesToMergeLetter calls. The same PFDataResponse is reused across attempts, so
        ' the returned ReturnCode reflects the last attempt. ReturnDataAsString is set only by a
        ' successful attempt.
        Do
            RMAPIResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, Endpoint)
            PFDataResponse.ProcessRMAPIError(RMAPIResponse, False)
            If PFDataResponse.ReturnCode = 0 Then
                PFDataResponse.ReturnDataAsString = RMAPIResponse.ReturnData
            End If
            forLoopCounter = forLoopCounter + 1
        Loop Until forLoopCounter >= NumberOfTriesToMergeLetter Or PFDataResponse.ReturnCode = 0
        Return PFDataResponse

    End Function

    ''' <summary>
    ''' Works like GetMergedLetter, but the call is a POST whose body carries the ask values, and
    ''' Nothing is passed as the logger.
    ''' </summary>
    Public Function GetMergedLetterWithAsk(RestURL As String, APIToken As String, Recipients As List(Of LetterRecipients), LetterTemplateID As Integer, ReturnType As RentManagerAPIHelper.GetOptionsReturnType, AskValues As List(Of KeyValuePairModel)) As PFDataResponse
        ' Create a comma delimited string of recipients to merge the letter for

        Dim RentManagerAPIHelper As New RentManagerAPIHelper
        Dim Endpoint As String
        Dim ReturnTypeString As String
        Dim RecipientsAsCommaDelimitedString As String
        Dim RMAPIResponse As RMAPIResponse
        Dim PFDataResponse As New PFDataResponse

        ReturnTypeString = RentManagerAPIHelper.GetOptionsReturnTypeAsString(ReturnType)
        RecipientsAsCommaDelimitedString = String.Join(",", Recipients.Select(Function(x) x.LetterRecipientID))
        Endpoint = "/LetterTemplates/" + LetterTemplateID.ToString + "/MergeLetterTemplate?GetOptions=" + ReturnTypeString + "&recipientIDs=" + RecipientsAsCommaDelimitedString

        ' The ask values are serialized once, outside the loop, and the same JSON body is resent
        ' on every retry.
        Dim NewValue As String = Newtonsoft.Json.JsonConvert.SerializeObject(AskValues)

        Dim forLoopCounter As Integer = 0
        Do
            RMAPIResponse = RentManagerAPIHelper.PostRentManagerData(RestURL, APIToken, Endpoint, NewValue, Nothing)
            PFDataResponse.ProcessRMAPIError(RMAPIResponse, False)
            If PFDataResponse.ReturnCode = 0 Then
                PFDataResponse.ReturnDataAsString = RMAPIResponse.ReturnData
            End If
            forLoopCounter = forLoopCounter + 1
        Loop Until forLoopCounter >= NumberOfTriesToMergeLetter Or PFDataResponse.ReturnCode = 0
        Return PFDataResponse

    End Function

End Class
