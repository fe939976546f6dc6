' Uploads a document to a remote mail API under the "/documents" path, in three ways:
' synchronously from a local file, asynchronously from a local file, and asynchronously from a
' blob-storage file definition. Each method packs the document name, class and format into a
' NameValueCollection of form parameters and hands it, with the file, to a new API helper. It then
' turns the helper's response into a PFDataResponse through ProcessC2MAPIError. No state is kept
' between calls, because each call builds its own helper and response.
Imports System
Imports System.Collections.Concurrent
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net.Mail
Imports Alvinex.Core
Imports Alvinex.Core.BlobStorage
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip
Imports iText.IO.Font
Imports iText.Kernel.Font
Imports iText.Kernel.Geom
Imports iText.Kernel.Pdf
Imports iText.Kernel.Pdf.Canvas
Imports iText.Layout
Imports iText.Layout.Element
Imports iText.Layout.Properties
Imports iText.StyledXmlParser.Css
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports Newtonsoft.Json
Imports Alvinex.Core.Models.Utilities
Imports RestSharp

Namespace C2MDocument

    Public Class document

        ''' <summary>
        ''' Value callers can pass as DocumentFormat; none of the methods checks the format string
        ''' it receives.
        ''' </summary>
        Public Const DocumentFormatPDF As String = "pdf"

        Public Function CreateDocument(ByVal RestURL As String, ByVal AuthInfo As String, ByVal DocumentName As String, ByVal DocumentClass As String, ByVal DocumentFormat As String, ByVal File As String, ByVal DeleteFileAfterUse As Boolean) As PFDataResponse
            '\--	Execute the REST Call
            Dim Params As NameValueCollection = New NameValueCollection
            ' These three keys are the form field names sent with the upload, and both async
            ' overloads repeat them, so renaming a key means changing it in all three methods.
            Params.Add("documentName", DocumentName)
            Params.Add("documentClass", DocumentClass)
            Params.Add("documentFormat", DocumentFormat)

            Dim c2MAPIHelper As New Click2MailAPIHelper
            Dim res2 As New PFDataResponse
            ' "/documents" is a path under RestURL, and DeleteFileAfterUse is passed through
            ' unchanged, so the helper decides whether the local file is removed.
            Dim resp = c2MAPIHelper.PostClick2MailFile(
                RestURL,
                AuthInfo,
                "/documents",
                File,
                Params,
                DeleteFileAfterUse
            )
            ' The raw helper response is not returned; ProcessC2MAPIError copies its outcome into
            ' res2, and callers inspect that PFDataResponse instead.
            res2.ProcessC2MAPIError(resp)
            Return res2
        End Function
        Public Async Function CreateDocumentAsync(
            blobService As IBlobService,
            RestURL As String,
            AuthInfo As String,
            DocumentName As String,
            DocumentClass As String,
            DocumentFormat As String,
            azureFileDefinition As Alvinex.Core.BlobStorage.AzureFileDefinition
        ) As Task(Of PFDataResponse)

            Dim Params As NameValueCollection = New NameValueCollection
            Params.Add("documentName", DocumentName)
            Params.Add("documentClass", DocumentClass)
            Params.Add("documentFormat", DocumentFormat)

            Dim c2MAPIHelper As New Click2MailAPIHelper
            Dim res2 As New PFDataResponse
            ' The blob service and file definition take the place of a local path, and the delete
            ' flag is fixed to False, so this overload never asks the helper to delete its source.
            Dim resp = Await c2MAPIHelper.PostClick2MailAzureFile(
                blobService,
                RestURL,
                AuthInfo,
                "/documents",
                azureFileDefinition,
                Params,
                False
            )
            res2.ProcessC2MAPIError(resp)
            Return res2
        End Function

        Public Async Function CreateDocumentAsync(
            RestURL As String,
            AuthInfo As String,
            DocumentName As String,
            DocumentClass As String,
            DocumentFormat As String,
            File As String,
            DeleteFileAfterUse As Boolean
        ) As Task(Of PFDataResponse)

            Dim Params As NameValueCollection = New NameValueCollection
            Params.Add("documentName", DocumentName)
            Params.Add("documentClass", DocumentClass)
            Params.Add("documentFormat", DocumentFormat)

            Dim c2MAPIHelper As New Click2MailAPIHelper
            Dim res2 As New PFDataResponse
            ' Same request as CreateDocument, except that it awaits the helper's async local-file
            ' upload.
            Dim resp = Await c2MAPIHelper.PostClick2MailFileAsync(
                RestURL,
                AuthInfo,
                "/documents",
                File,
                Params,
                DeleteFileAfterUse
            )
            res2.ProcessC2MAPIError(resp)
            Return res2
        End Function


    End Class

End Namespace
