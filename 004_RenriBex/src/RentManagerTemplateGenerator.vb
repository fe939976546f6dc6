' Provides two generic generators that plug into RentManagerTemplateGenerator by overriding
' RunTemplate: one runs a letter template and one runs a statement template against the REST API.
' Both request the PDF URL return type and pass the recipients, batch size, degree of parallelism,
' transaction ID and logger held by the base class. Each raw API response becomes a PFDataResponse
' of RunLetterUniversalResponse, with the deserialized JSON flattened into one entry per file
' link. The return code, error message, HTTP status and raw payload are copied across, so failed
' calls still appear in the result list. Template IDs, dates, comment and display flags are fixed
' at construction and only read when RunTemplate runs.
Imports System.Collections.Concurrent
Imports System.IO
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.Utilities
Imports Microsoft.Extensions.Logging

Public Class RentManagerLetterGenerator(Of T As LetterRecipientBase)
    Inherits RentManagerTemplateGenerator(Of T)

    ''' <summary>
    ''' Always replaced by the constructor's letterTemplateID, so the -1 initializer is only seen
    ''' before that assignment.
    ''' </summary>
    Private _letterTemplateID As Integer = -1

    Public Sub New(
        blobService As IBlobService,
        rentManagerRestURL As String,
        apiToken As String,
        transactionID As Guid,
        letterTemplateID As Integer,
        documentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints,
        azureTargetPath As AzureFileDefinition,
        sourceContainer As String,
        targetContainer As String,
        recipients As IEnumerable(Of T),
        batchSize As Integer,
        maxDegreeOfParallelism As Integer,
        Optional logger As ILogger = Nothing,
        Optional letterTemplateType As String = Nothing)

        ' The base class stores the shared settings, including the optional letterTemplateType
        ' that RunTemplate later reads back as _letterTemplateType.
        MyBase.New(blobService, rentManagerRestURL, apiToken, transactionID, documentDimensionsConstraints, azureTargetPath, sourceContainer, targetContainer, recipients, batchSize, maxDegreeOfParallelism, logger, letterTemplateType)

        _letterTemplateID = letterTemplateID
    End Sub

    Protected Overrides Function RunTemplate() As IList(Of PFDataResponse(Of RunLetterUniversalResponse))
        ' First run the letter against the REST API, using multithreading if it is available

        Dim L = New Letters()

        ' Yields a sequence of responses, each with a return code, status fields and a JSON
        ' payload to be parsed below.
        Dim ReturnList = L.RunLetterTemplates(
            _rentManagerRestURL,
            _apiToken,
            Recipients,
            _letterTemplateID,
            RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl,
            _transactionID,
            _batchSize,
            _maxDegreeOfParallelism,
            _logger,
            _letterTemplateType)


        ' Now that we have the output of the letters, build the basic list of files.
        ' Note that we're parsing the JSON response load for each of the letters.  Then we're 
        ' breaking it out by FileLinks.
        Dim ReturnProcessingList = New List(Of PFDataResponse(Of RunLetterUniversalResponse))

        ' Every input response produces exactly one output response in the same order, whether or
        ' not it succeeded.
        For Each LetterResponse In ReturnList
            Dim ValueList = New List(Of RunLetterUniversalResponse)
            ' Codes 0 and -4 are both parsed. Any other code leaves ValueList empty while the
            ' error fields are still copied below.
            If LetterResponse.ReturnCode = 0 OrElse LetterResponse.ReturnCode = -4 Then ' Letter runs were successful
                ' For letters the payload is a JSON array, one RunLetterTemplateResponse per
                ' entity.
                Dim RunLetterTemplateResponses As IList(Of RunLetterTemplateResponse) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of IList(Of RunLetterTemplateResponse))(LetterResponse.ReturnDataAsJSON)
                For Each LetterTemplateResponse In RunLetterTemplateResponses
                    ' An entity with three file links yields three entries that share its
                    ' EntityName and EntityKeyID. An entity whose FileLinks is Nothing still
                    ' yields one entry, with no FileName or URL, so it is not dropped from the
                    ' output.
                    If LetterTemplateResponse.FileLinks IsNot Nothing Then
                        For Each File In LetterTemplateResponse.FileLinks
                            ValueList.Add(New RunLetterUniversalResponse With {
                                .EntityName = LetterTemplateResponse.EntityName,
                                .EntityKeyID = LetterTemplateResponse.EntityKeyID,
                                .FileName = File.FileName,
                                .URL = File.URL
                            })
                        Next
                    Else
                        ValueList.Add(New RunLetterUniversalResponse With {
                              .EntityName = LetterTemplateResponse.EntityName,
                              .EntityKeyID = LetterTemplateResponse.EntityKeyID
                          })

                    End If
                Next

            End If
            ' Status and raw payload fields are copied unchanged, so callers can inspect failures
            ' alongside the flattened ValueList.
            Dim NewLetterResponse As PFDataResponse(Of RunLetterUniversalResponse) = New PFDataResponse(Of RunLetterUniversalResponse) With {
                .ReturnCode = LetterResponse.ReturnCode,
                .ErrorMessage = LetterResponse.ErrorMessage,
                .HttpStatus = LetterResponse.HttpStatus,
                .ReturnDataAsJSON = LetterResponse.ReturnDataAsJSON,
                .ReturnDataAsString = LetterResponse.ReturnDataAsString,
                .ValueList = ValueList
            }
            ReturnProcessingList.Add(NewLetterResponse)
        Next

        Return ReturnProcessingList


    End Function


End Class

Public Class RentManagerStatementGenerator(Of T As LetterRecipientBase)
    Inherits RentManagerTemplateGenerator(Of T)


    ''' <summary>
    ''' All statement options are ReadOnly and set once in the constructor, then passed to the API
    ''' in RunTemplate.
    ''' </summary>
    Private ReadOnly _statementTemplateID As Integer = -1
    Private ReadOnly _startDate As Date
    Private ReadOnly _endDate As Date
    Private ReadOnly _comment As String
    Private ReadOnly _showUnpostedPerDayLateFeesToDay As Boolean
    Private ReadOnly _showDailyInterestLoans As Boolean
    Private ReadOnly _showMeterReadingsAndUsage As Boolean
    Private ReadOnly _showCalculationDetailsMUPlus As Boolean

    Public Sub New(
        blobService As IBlobService,
        rentManagerRestURL As String,
        apiToken As String,
        transactionID As Guid,
        statementTemplateID As Integer,
        startDate As Date,
        endDate As Date,
        comment As String,
        showUnpostedPerDayLateFeesToDay As Boolean,
        showDailyInterestLoans As Boolean,
        showMeterReadingsAndUsage As Boolean,
        showCalculationDetailsMUPlus As Boolean,
        DocumentDimensionsConstraints As PdfUtilities.DocumentDimensionsConstraints,
        azureTargetPath As AzureFileDefinition,
        sourceContainer As String,
        targetContainer As String,
        Recipients As IEnumerable(Of T),
        batchSize As Integer,
        maxDegreeOfParallelism As Integer,
        Optional logger As ILogger = Nothing)


        ' No letterTemplateType is passed here, so the base receives its optional default for that
        ' parameter.
        MyBase.New(blobService, rentManagerRestURL, apiToken, transactionID, DocumentDimensionsConstraints, azureTargetPath, sourceContainer, targetContainer, Recipients, batchSize, maxDegreeOfParallelism, logger)


        _statementTemplateID = statementTemplateID
        _startDate = startDate
        _endDate = endDate
        _comment = comment
        _showUnpostedPerDayLateFeesToDay = showUnpostedPerDayLateFeesToDay
        _showDailyInterestLoans = showDailyInterestLoans
        _showMeterReadingsAndUsage = showMeterReadingsAndUsage
        _showCalculationDetailsMUPlus = showCalculationDetailsMUPlus
    End Sub

    Protected Overrides Function RunTemplate() As IList(Of PFDataResponse(Of RunLetterUniversalResponse))
        Dim S As New Statements
        ' Sends the date range, comment and the four display flags with the statement template ID,
        ' and uses the same batching and parallelism settings as letters.
        Dim LetterList = S.RunStatementTemplate(
            _rentManagerRestURL,
            _apiToken,
            Recipients,
            _statementTemplateID,
            _startDate,
            _endDate,
            _comment,
            _showUnpostedPerDayLateFeesToDay,
            _showDailyInterestLoans,
            _showMeterReadingsAndUsage,
            _showCalculationDetailsMUPlus,
            RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl,
            _transactionID,
            _batchSize,
            _maxDegreeOfParallelism,
            _logger)

        Dim ReturnProcessingList = New List(Of PFDataResponse(Of RunLetterUniversalResponse))
        For Each LetterResponse In LetterList
            Dim ValueList = New List(Of RunLetterUniversalResponse)
            ' Only 0 counts as success here. The letter generator also accepts -4.
            If LetterResponse.ReturnCode = 0 Then
                ' Without a return code of 0, the call to the API was unsucessful.

                Dim LetterStatementResponse As RunLetterStatementResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of RunLetterStatementResponse)(LetterResponse.ReturnDataAsJSON)
                ' For statements the payload is a single object whose URLs groups file links by
                ' unit. Each entry takes its name from the unit's Description and its key from the
                ' file link. For example, units with two and one files give three entries.
                For Each unit In LetterStatementResponse.URLs
                    For Each File In unit.FileLinks
                        ValueList.Add(New RunLetterUniversalResponse With {
                            .EntityName = unit.Description,
                            .EntityKeyID = File.EntityKeyID,
                            .FileName = File.FileName,
                            .URL = File.URL
                        })
                    Next
                Next
            End If
            ' Built the same way as in the letter generator, so both subclasses return an
            ' identical result shape to the base class.
            Dim NewLetterResponse As PFDataResponse(Of RunLetterUniversalResponse) = New PFDataResponse(Of RunLetterUniversalResponse) With {
                .ReturnCode = LetterResponse.ReturnCode,
                .ErrorMessage = LetterResponse.ErrorMessage,
                .HttpStatus = LetterResponse.HttpStatus,
                .ReturnDataAsJSON = LetterResponse.ReturnDataAsJSON,
                .ReturnDataAsString = LetterResponse.ReturnDataAsString,
                .ValueList = ValueList
            }
            ReturnProcessingList.Add(NewLetterResponse)
        Next
        ' The list has one element per API response, in order. Each ValueList may be empty when
        ' the call failed.
        Return ReturnProcessingList
    End Function

End Class
