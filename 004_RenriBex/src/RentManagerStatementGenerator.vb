' Runs a statement template for a date range over the inherited recipients and turns the responses
' into the same flattened PDF link list the letter generator produces. The constructor forwards
' shared settings to the base generator and keeps the template ID, date range, comment and four
' display flags. RunTemplate overrides the base's abstract step and passes all of these to
' Statements.RunStatementTemplate. Each successful response is parsed as one statement holding URL
' groups, and each group's file links become separate items. Failed responses keep their status
' and raw data but get an empty link list.
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.Services
Imports Alvinex.Core.Models.Utilities.PdfUtilities
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json
Imports System
Imports System.Collections.Generic

Public Class RentManagerStatementGenerator
    Inherits RentManagerTemplateGenerator

#Region " members "

    ''' <summary>
    ''' All members are ReadOnly and set only in the constructor, so one instance always runs the
    ''' same template, range and options. The -1 initial value is always overwritten.
    ''' </summary>
    Private ReadOnly _statementTemplateID As Integer = -1

    ''' <summary>
    ''' The start and end dates are passed unchanged to RunStatementTemplate.
    ''' </summary>
    Private ReadOnly _startDate As Date

    Private ReadOnly _endDate As Date

    Private ReadOnly _comment As String

    ''' <summary>
    ''' The four Show flags are forwarded by position. Swapping two of these Boolean constructor
    ''' arguments still compiles but changes which statement details are produced.
    ''' </summary>
    Private ReadOnly _showUnpostedPerDayLateFeesToDay As Boolean

    Private ReadOnly _showDailyInterestLoans As Boolean

    Private ReadOnly _showMeterReadingsAndUsage As Boolean

    Private ReadOnly _showCalculationDetailsMUPlus As Boolean

#End Region

#Region " CTOR "
    Public Sub New(blobService As IBlobService, rentManagerRestURL As String, apiToken As String, transactionID As Guid,
                   statementTemplateID As Integer, startDate As Date, endDate As Date, comment As String,
                   showUnpostedPerDayLateFeesToDay As Boolean,
                   showDailyInterestLoans As Boolean, showMeterReadingsAndUsage As Boolean,
                   showCalculationDetailsMUPlus As Boolean,
                   DocumentDimensionsConstraints As DocumentDimensionsConstraints, azureTargetPath As AzureFileDefinition,
                   sourceContainer As String, targetContainer As String, Recipients As IEnumerable(Of LetterRecipients),
                   batchSize As Integer, maxDegreeOfParallelism As Integer, Optional logger As ILogger = Nothing)

        ' Unlike the letter generator, this call leaves out the base's optional template type
        ' argument.
        MyBase.New(blobService, rentManagerRestURL, apiToken, transactionID, DocumentDimensionsConstraints,
                   azureTargetPath, sourceContainer, targetContainer, Recipients, batchSize, maxDegreeOfParallelism, logger)

        _statementTemplateID = statementTemplateID
        _startDate = startDate
        _endDate = endDate
        _comment = comment
        _showUnpostedPerDayLateFeesToDay = showUnpostedPerDayLateFeesToDay
        _showDailyInterestLoans = showDailyInterestLoans
        _showMeterReadingsAndUsage = showMeterReadingsAndUsage
        _showCalculationDetailsMUPlus = showCalculationDetailsMUPlus

    End Sub
#End Region

#Region " ABSTRACT ITEMS "

    Protected Overrides Function RunTemplate() As IList(Of PFDataResponse(Of RunLetterUniversalResponse))

        Dim statements As New Statements()

        ' Asks for PDF URLs. The result is a list of PFDataResponse, each reshaped below.
        Dim statementResult = statements.RunStatementTemplate(_rentManagerRestURL, _apiToken,
                                                              Recipients, _statementTemplateID,
                                                              _startDate, _endDate,
                                                              _comment, _showUnpostedPerDayLateFeesToDay,
                                                              _showDailyInterestLoans, _showMeterReadingsAndUsage,
                                                              _showCalculationDetailsMUPlus,
                                                              RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl,
                                                              _transactionID, _batchSize,
                                                              _maxDegreeOfParallelism, _logger)

        Dim pdfOutput As New List(Of PFDataResponse(Of RunLetterUniversalResponse))

        For Each pFDataResponse In statementResult

            Dim fileLinks As New List(Of RunLetterUniversalResponse)

            ' Only ReturnCode 0 is parsed. Other codes keep an empty ValueList.
            If pFDataResponse.ReturnCode = 0 Then

                ' Unlike letters, each successful response holds a single statement object, whose
                ' URLs list groups file links under a description.
                Dim statement As RunLetterStatementResponse = JsonConvert.DeserializeObject(Of RunLetterStatementResponse)(pFDataResponse.ReturnDataAsJSON)

                For Each url In statement.URLs
                    For Each fl In url.FileLinks
                        ' EntityName comes from the group's Description, while the key ID comes
                        ' from each link. Links in one group therefore share a name but may differ
                        ' in key, and two groups of two links give four items.
                        fileLinks.Add(New RunLetterUniversalResponse With {
                                 .EntityName = url.Description,
                                 .EntityKeyID = fl.EntityKeyID,
                                 .FileName = fl.FileName,
                                 .URL = fl.URL
                              })
                    Next
                Next
            End If

            ' Status fields and raw data are copied as they are, next to the flattened links.
            pdfOutput.Add(New PFDataResponse(Of RunLetterUniversalResponse) With {
                        .ReturnCode = pFDataResponse.ReturnCode,
                        .ErrorMessage = pFDataResponse.ErrorMessage,
                        .HttpStatus = pFDataResponse.HttpStatus,
                        .ReturnDataAsJSON = pFDataResponse.ReturnDataAsJSON,
                        .ReturnDataAsString = pFDataResponse.ReturnDataAsString,
                        .ValueList = fileLinks
                     })
        Next

        Return pdfOutput

    End Function

#End Region

End Class
