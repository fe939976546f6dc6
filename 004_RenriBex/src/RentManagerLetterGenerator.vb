' Runs a letter template for the inherited recipient list and reshapes each returned response into
' a uniform list of PDF file links. The constructor forwards shared settings to the base generator
' and keeps only the template ID. RunTemplate overrides the base's abstract step: it calls
' Letters.RunLetterTemplates, then flattens each successful response's documents and their file
' links into RunLetterUniversalResponse items. Failed responses are carried over with their codes
' and messages but an empty link list, so the output has one entry per response received.
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.Services
Imports Alvinex.Core.Models.Utilities.PdfUtilities
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json
Imports System.Collections.Generic

Public Class RentManagerLetterGenerator
    Inherits RentManagerTemplateGenerator

    ''' <summary>
    ''' Starts at -1 and is replaced by the constructor argument, which is sent as given to the
    ''' letter API.
    ''' </summary>
    Private _letterTemplateID As Integer = -1

#Region " CTOR "
    Public Sub New(blobService As IBlobService, rentManagerRestURL As String, apiToken As String, transactionID As Guid,
                   letterTemplateID As Integer, documentDimensionsConstraints As DocumentDimensionsConstraints,
                   azureTargetPath As AzureFileDefinition, sourceContainer As String, targetContainer As String,
                   recipients As IEnumerable(Of LetterRecipients), batchSize As Integer, maxDegreeOfParallelism As Integer,
                   Optional logger As ILogger = Nothing,
                   Optional letterTemplateType As String = Nothing)

        ' All shared settings, including the optional letter template type, go to the base class,
        ' whose protected fields RunTemplate later reads.
        MyBase.New(blobService, rentManagerRestURL, apiToken, transactionID, documentDimensionsConstraints,
                   azureTargetPath, sourceContainer, targetContainer, recipients, batchSize, maxDegreeOfParallelism,
                   logger, letterTemplateType)

        _letterTemplateID = letterTemplateID

    End Sub
#End Region
#Region " ABSTRACT ITEMS "

    Protected Overrides Function RunTemplate() As IList(Of PFDataResponse(Of RunLetterUniversalResponse))

        Dim letters As Letters = New Letters()

        ' Asks for PDF URLs rather than document content. Recipients, batch size and parallelism
        ' are handed to RunLetterTemplates, which returns a list of PFDataResponse that is
        ' reshaped one by one below.
        Dim lettersResult As IList(Of PFDataResponse) = letters.RunLetterTemplates(_rentManagerRestURL, _apiToken,
                                                                                   Recipients, _letterTemplateID,
                                                                                   RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl,
                                                                                   _transactionID, _batchSize,
                                                                                   _maxDegreeOfParallelism,
                                                                                   _logger, _letterTemplateType)


        Dim pdfOutput As New List(Of PFDataResponse(Of RunLetterUniversalResponse))

        For Each pFDataResponse In lettersResult

            Dim fileLinks As New List(Of RunLetterUniversalResponse)

            ' A ReturnCode of 0 is the only case treated as success. Any other code skips parsing,
            ' so that entry keeps an empty ValueList.
            If pFDataResponse.ReturnCode = 0 Then

                ' The JSON holds a list of documents, each naming an entity and carrying its own
                ' file links.
                Dim docs = JsonConvert.DeserializeObject(Of IList(Of RunLetterTemplateResponse))(pFDataResponse.ReturnDataAsJSON)

                For Each doc In docs
                    For Each fl In doc.FileLinks
                        ' Each link becomes its own item carrying the parent document's entity
                        ' name and key, so two documents with three links each yield six items.
                        fileLinks.Add(New RunLetterUniversalResponse With {
                                     .EntityName = doc.EntityName,
                                     .EntityKeyID = doc.EntityKeyID,
                                     .FileName = fl.FileName,
                                     .URL = fl.URL
                                  })
                    Next
                Next

            End If

            ' Copies the status fields and the raw JSON and string data unchanged, so callers can
            ' still inspect the original response next to the flattened links.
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
