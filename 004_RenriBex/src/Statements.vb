' Generates statements through a REST reporting API by turning a custom form (statement template)
' ID into its system report ID, then posting report runs for lists of recipient IDs.
' RunStatementTemplate resolves the report ID, reads the report's declared parameters, fills in
' values for the supported ones and posts the recipients in parallel batches. GetStatementReports
' resolves the ID and posts all recipients in one request. Each lookup and the single-request post
' retry up to NumberOfTriesToMergeLetter times, stopping at the first success.
' SupportedReportParameters must stay in step with the cases in GetReportParameterMap.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Holds no per-call state beyond the read-only set of supported parameter names, so all data flows
''' through method arguments and return values.
''' </summary>
Public Class Statements
    ' The number of tries to merge a String Table until we get an error.
    Const NumberOfTriesToMergeLetter As Integer = 20

    ' Add new supported report parameters to this hashset.
    ' Review GetReportParameterMap() before adding
    Private ReadOnly SupportedReportParameters As HashSet(Of String) =
        New HashSet(Of String) From {"StartDate", "EndDate", "COMMENT", "BATCHCUSTS", "EXCLUDEZEROS",
                                     "SHOWPERDAYLATE", "SHOWDILOANS", "SHOWUTILREADS", "SHOWUTILSTMT"}

    ''' <summary>
    ''' Returns one PFDataResponse per posted batch. If a setup step fails, it returns a single
    ''' failure entry instead and no batch is posted; stream return types and null or empty
    ''' recipient lists throw before any API call.
    ''' </summary>
    Public Function RunStatementTemplate(Of TRecipient)(RestURL As String, APIToken As String, Recipients As IEnumerable(Of TRecipient),
                                         StatementTemplateID As Integer, StartDate As DateTime, EndDate As DateTime,
                                         Comments As String, ShowUnpostedPerDayLateFeesToDay As Boolean,
                                         ShowDailyInterestLoans As Boolean, ShowMeterReadingsAndUsage As Boolean,
                                         ShowCalculationDetailsMUPlus As Boolean,
                                         ReturnType As RentManagerAPIHelper.GetOptionsReturnType, SendMailTransactionLogID As Guid, Optional batchSize As Integer = 25,
                                         Optional maxDegreeOfParallelism As Integer = 5, Optional logger As ILogger = Nothing) As IList(Of PFDataResponse)

        ' Swaps a missing logger for NullLogger so the posting code can log without null checks.
        logger = If(logger, Abstractions.NullLogger.Instance)
        ' A concurrent bag is needed because batch bodies run on several threads and add results
        ' at the same time.
        Dim ReturnList As New ConcurrentBag(Of PFDataResponse)

        Select Case ReturnType
            Case RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFStream
                Throw New NotSupportedException("Streams are not supported by RunStatementTemplate")
            Case Else
                ' Count on an IEnumerable walks the sequence, so Recipients is enumerated here and
                ' again when batching.
                If Recipients Is Nothing OrElse Recipients.Count = 0 Then
                    Throw New ArgumentException("Cannot be null or empty", NameOf(Recipients))
                End If

                Dim RMAPI As New RentManagerAPIHelper
                Dim GetOptionsAsString As String = RMAPI.GetOptionsReturnTypeAsString(ReturnType)

                Dim SystemStatementResponse As PFDataResponse

                ' Reports are addressed by system report ID, not by template ID, so this lookup
                ' must succeed first; Exit Select skips to returning the single failure.
                SystemStatementResponse = GetSystemStatementID(RestURL, APIToken, StatementTemplateID)
                If SystemStatementResponse.ReturnCode <> 0 Then
                    ReturnList.Add(SystemStatementResponse) ' Failed to get the system statement ID
                    Exit Select
                End If

                Dim SystemStatementID = SystemStatementResponse.ReturnDataAsInteger

                Dim ReportParametersResponse = GetReportParameters(RestURL, APIToken, SystemStatementID)

                If ReportParametersResponse.ReturnCode <> 0 Then
                    ReturnList.Add(ReportParametersResponse) ' failed to get list
                    Exit Select
                End If

                If ReportParametersResponse.ValueList Is Nothing Then
                    ' no parameters for report, so do not generate our custom parameters.
                    ReturnList.Add(New PFDataResponse With {.ReturnCode = -2, .ErrorMessage = "Given report has no parameters."})
                    Exit Select
                End If

                ' Builds values for every supported name; GetReportParameterRequest then keeps
                ' only those the report actually declares.
                Dim ParameterMap = GetReportParameterMap(StartDate, EndDate, Comments,
                                                         ShowUnpostedPerDayLateFeesToDay, ShowDailyInterestLoans,
                                                         ShowMeterReadingsAndUsage, ShowCalculationDetailsMUPlus)

                Dim ParameterRequest = GetReportParameterRequest(ReportParametersResponse.ValueList, ParameterMap)

                ' RunReportSeparate is used here, while GetStatementReports uses RunReport.
                Dim postUrl = $"/Reports/{SystemStatementID}/RunReportSeparate?GetOptions={GetOptionsAsString}"

                ' Batch recipients, loop and generate the statements.
                Parallel.ForEach(Recipients.Select(Function(x As Object) CInt(x.LetterRecipientID)).BatchByNonRepeatingPartition(batchSize),
                                 New ParallelOptions With {.MaxDegreeOfParallelism = maxDegreeOfParallelism},
                                 Sub(batchRecipients As IEnumerable(Of Integer), state As ParallelLoopState, index As Integer)
                                     ' Runs once per recipient batch, at most
                                     ' maxDegreeOfParallelism at a time. Recipient IDs are read by
                                     ' late binding on LetterRecipientID and converted with CInt.
                                     ' Batches are grouped by batchSize before posting.
                                     Dim letterRecipsResponse As New PFDataResponse

                                     ' CUSTIDS carries the batch's comma-joined IDs, so IDs 3 and
                                     ' 7 give "3,7". MetaTag joins the transaction ID and the
                                     ' batch index, so batches 0 and 1 get "-0" and "-1" suffixes
                                     ' that tell their runs apart.
                                     Dim JSONData = New With {
                                                        .Parameters = New List(Of Object) From {
                                                            New With {.Parameter = "CUSTIDS",
                                                                      .Value = String.Join(",", batchRecipients.ToList)}},
                                                        .CustomFormID = StatementTemplateID,
                                                        .MetaTag = $"{SendMailTransactionLogID}-{index}"
                                                    }
                                     ' The report parameters are appended after CUSTIDS, so
                                     ' CUSTIDS is always first in the list.
                                     JSONData.Parameters.AddRange(ParameterRequest)

                                     Dim JSONRequest As String = JsonConvert.SerializeObject(JSONData)

                                     Dim stmtResponse = RMAPI.PostRentManagerData(RestURL, APIToken, postUrl,
                                                                      JSONRequest, logger)

                                     ' Only the status from the API response is recorded; unlike
                                     ' GetStatementReports, the response data is not copied into
                                     ' ReturnDataAsString.
                                     letterRecipsResponse.ProcessRMAPIError(stmtResponse, False)

                                     ReturnList.Add(letterRecipsResponse)
                                 End Sub)
        End Select

        ' A ConcurrentBag does not keep insertion order, so entries are not guaranteed to follow
        ' batch index.
        Return ReturnList.ToList
    End Function

    ''' <summary>
    ''' Posts every recipient in one RunReport request and returns the last attempt's response, with
    ''' the report data in ReturnDataAsString on success.
    ''' </summary>
    Public Function GetStatementReports(RestURL As String, APIToken As String, Recipients As List(Of LetterRecipients),
                                         StatementTemplateID As Integer,
                                         ReturnType As RentManagerAPIHelper.GetOptionsReturnType) As PFDataResponse
        Dim RMAPI As New RentManagerAPIHelper
        Dim requestURL As String
        Dim GetOptionsAsString As String
        Dim ReturnCode As RMAPIResponse
        Dim LetterRecipsResponse As New PFDataResponse
        Dim IDList As String

        GetOptionsAsString = RMAPI.GetOptionsReturnTypeAsString(ReturnType)
        ' IDs are comma-joined, so recipients 12 and 40 give "12,40"; an empty list gives an empty
        ' string.
        IDList = String.Join(",", Recipients.Select(Function(x) x.LetterRecipientID))

        Dim SystemStatementResponse As PFDataResponse

        SystemStatementResponse = GetSystemStatementID(RestURL, APIToken, StatementTemplateID)
        If SystemStatementResponse.ReturnCode <> 0 Then
            LetterRecipsResponse = SystemStatementResponse ' Failed to get the system statement ID
            Return LetterRecipsResponse
        End If

        Dim SystemStatementID = SystemStatementResponse.ReturnDataAsInteger

        requestURL = $"/Reports/{SystemStatementID}/RunReport?GetOptions={GetOptionsAsString}"

        ' Create the posting statement....
        Dim JSONRequest As String = JsonConvert.SerializeObject(New With {
                                                                .Parameters =
                                                                {New With {.Parameter = "CUSTIDS", .Value = IDList}},
                                                                .CustomFormID = StatementTemplateID
                                                                })

        ' Retries with no delay until an attempt returns code 0 or 20 attempts have been made.
        ' LetterRecipsResponse is reused, so the final attempt's status is what gets returned.
        Dim Try_Count = 0
        Do
            ReturnCode = RMAPI.PostRentManagerData(RestURL, APIToken, requestURL, JSONRequest, Nothing)
            LetterRecipsResponse.ProcessRMAPIError(ReturnCode, False)

            If LetterRecipsResponse.ReturnCode = 0 Then
                LetterRecipsResponse.ReturnDataAsString = ReturnCode.ReturnData
            End If

            Try_Count += 1
        Loop Until Try_Count >= NumberOfTriesToMergeLetter Or LetterRecipsResponse.ReturnCode = 0
        Return LetterRecipsResponse
    End Function

    ''' <summary>
    ''' Keeps the report's own parameter order and includes a name only if it is in
    ''' SupportedReportParameters; the match is case-sensitive. For declared StartDate, CUSTIDS and
    ''' EXCLUDEZEROS, the result is StartDate and EXCLUDEZEROS (False), and CUSTIDS is left to the
    ''' caller.
    ''' </summary>
    Private Function GetReportParameterRequest(reportParameters As IList(Of String), reportParamValueMap As Dictionary(Of String, Object)) As List(Of Object)
        Dim toReturn As New List(Of Object)

        For Each reportParam In reportParameters
            ' The map is built from the same set, so any name that passes this check is always
            ' present as a key below.
            If SupportedReportParameters.Contains(reportParam) Then
                toReturn.Add(New With {
                    .Parameter = reportParam,
                    .Value = reportParamValueMap(reportParam)
                })
            End If
        Next

        Return toReturn
    End Function

    ' Maps all supported report parameters to default values.
    Private Function GetReportParameterMap(StartDate As DateTime, EndDate As DateTime,
                                           Comments As String, ShowUnpostedPerDayLateFeesToDay As Boolean,
                                           ShowDailyInterestLoans As Boolean, ShowMeterReadingsAndUsage As Boolean,
                                           ShowCalculationDetailsMUPlus As Boolean) As Dictionary(Of String, Object)

        ' Keys come from SupportedReportParameters itself. A name added to the set without a
        ' matching case here falls to Case Else and is sent as False.
        Return SupportedReportParameters.ToDictionary(Function(x) x,
                                                      Function(y) As Object
                                                          Select Case y
                                                              Case "StartDate"
                                                                  ' Dates are formatted as yyyy-MM-dd with the
                                                                  ' invariant culture, so the server sees the same
                                                                  ' format whatever the machine's locale.
                                                                  Return StartDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                                                              Case "EndDate"
                                                                  Return EndDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                                                              Case "COMMENT"
                                                                  Return Comments
                                                              Case "BATCHCUSTS"
                                                                  Return True
                                                              Case "EXCLUDEZEROS"
                                                                  Return False
                                                              Case "SHOWPERDAYLATE"
                                                                  Return ShowUnpostedPerDayLateFeesToDay
                                                              Case "SHOWDILOANS"
                                                                  Return ShowDailyInterestLoans
                                                              Case "SHOWUTILREADS"
                                                                  Return ShowMeterReadingsAndUsage
                                                              Case "SHOWUTILSTMT"
                                                                  Return ShowCalculationDetailsMUPlus
                                                              Case Else
                                                                  Return False
                                                          End Select
                                                      End Function)
    End Function

    ''' <summary>
    ''' RunStatementTemplate calls this with the system report ID, despite the parameter name. It
    ''' returns the declared parameter names in ValueList, which is an empty list rather than
    ''' Nothing after a failed or empty lookup.
    ''' </summary>
    Private Function GetReportParameters(RestURL As String, APIToken As String, StatementTemplateID As Integer) As PFDataResponse(Of String)
        Dim ReturnValue As New PFDataResponse(Of String)
        Dim ReportParameters As List(Of String)

        Dim RMAPI As New RentManagerAPIHelper
        Dim requestURL As String
        Dim rmapiResponse As RMAPIResponse
        Dim LetterRecipsResponse As New PFDataResponse

        ' Asks for only the Name field of each embedded ReportParameter to keep the response
        ' small.
        requestURL = $"/Reports/{StatementTemplateID}/ReportParameters?embeds=ReportParameter&fields=ReportParameter(Name)"

        Dim Try_Count = 0
        Dim jsonOBJ As JArray
        Do
            ' The list is recreated on every attempt, so names from an earlier attempt are never
            ' mixed into a later one.
            ReportParameters = New List(Of String)
            rmapiResponse = RMAPI.GetRentManagerData(RestURL, APIToken, requestURL)
            LetterRecipsResponse.ProcessRMAPIError(rmapiResponse, False)

            If LetterRecipsResponse.ReturnCode = 0 Then
                LetterRecipsResponse.ReturnDataAsString = rmapiResponse.ReturnData

                If Not String.IsNullOrEmpty(rmapiResponse.ReturnData) Then
                    jsonOBJ = JArray.Parse(rmapiResponse.ReturnData)
                    If jsonOBJ.Count <> 0 Then
                        For Each record In jsonOBJ
                            ' Records without a ReportParameter object or a Name are skipped
                            ' instead of failing the parse.
                            If Not record Is Nothing AndAlso Not record("ReportParameter") Is Nothing AndAlso Not record("ReportParameter")("Name") Is Nothing Then
                                ReportParameters.Add(CStr(record("ReportParameter")("Name")))
                            End If
                        Next
                    End If
                End If
            End If

            Try_Count += 1
            ' ValueList is assigned on every pass, so it ends up holding the last attempt's names.
            ReturnValue.ValueList = ReportParameters
        Loop Until Try_Count >= NumberOfTriesToMergeLetter Or LetterRecipsResponse.ReturnCode = 0

        ' The status fields are copied from the untyped working response into the typed result
        ' that is returned.
        ReturnValue.ReturnCode = LetterRecipsResponse.ReturnCode
        ReturnValue.ErrorMessage = LetterRecipsResponse.ErrorMessage
        ReturnValue.ReturnDataAsString = LetterRecipsResponse.ReturnDataAsString
        ReturnValue.ReturnDataAsJSON = LetterRecipsResponse.ReturnDataAsJSON

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the system report ID in ReturnDataAsInteger after a successful lookup, using the
    ''' same retry loop as the other lookups.
    ''' </summary>
    Private Function GetSystemStatementID(RestURL As String, APIToken As String, StatementTemplateID As Integer) As PFDataResponse
        Dim RMAPI As New RentManagerAPIHelper
        Dim requestURL As String
        Dim rmapiResponse As RMAPIResponse
        Dim LetterRecipsResponse As New PFDataResponse

        ' Filters custom forms to the given template ID and embeds only the linked SystemReport's
        ' ReportID.
        requestURL = $"/CustomForms?embeds=SystemReport&filters=CustomFormID,eq,{StatementTemplateID}&fields=SystemReport(ReportID)"

        Dim Try_Count = 0
        Do
            rmapiResponse = RMAPI.GetRentManagerData(RestURL, APIToken, requestURL)
            LetterRecipsResponse.ProcessRMAPIError(rmapiResponse, False)

            If LetterRecipsResponse.ReturnCode = 0 Then
                LetterRecipsResponse.ReturnDataAsString = rmapiResponse.ReturnData

                If Not String.IsNullOrEmpty(rmapiResponse.ReturnData) Then
                    Dim jsonOBJ = JArray.Parse(rmapiResponse.ReturnData)
                    ' The integer is set only when exactly one form matches. With zero or several
                    ' matches, ReturnDataAsInteger keeps its existing value even though ReturnCode
                    ' can be 0.
                    If jsonOBJ.Count = 1 Then
                        ' Return the first (and only) value in the array.
                        LetterRecipsResponse.ReturnDataAsInteger =
                                    CInt(If(jsonOBJ.FirstOrDefault()?("SystemReport")?("ReportID"),
                                       CType(284, JToken)))
                    End If
                End If
            End If

            Try_Count += 1
        Loop Until Try_Count >= NumberOfTriesToMergeLetter Or LetterRecipsResponse.ReturnCode = 0

        Return LetterRecipsResponse
    End Function
End Class
