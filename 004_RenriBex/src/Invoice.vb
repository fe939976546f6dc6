' Models a Rent Manager invoice with its detail lines and the API calls around it. Create and
' CreateInvoices serialize invoices to JSON and post them to the Invoices endpoint, DeleteInvoice
' removes one by ID, and the report methods run a fixed report for one invoice, returning its PDF
' URL or saving the PDF locally. Each API reply goes through PFDataResponse.ProcessRMAPIError, and
' callers read success from the returned object. One method queries a MySQL Invoices table
' instead.
Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports Alvinex.Core
Imports Newtonsoft.Json
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports System.Net

Public Class Invoice

    Public Property InvoiceID As Integer
    Public Property PropertyID As Integer
    Public Property AccountID As Integer
    Public Property InvoiceDate As DateTime
    Public Property DueDate As DateTime
    Public Property Comment As String
    Public Property SubTotal As Decimal
    Public Property TotalAmount As Decimal
    Public Property TermID As Integer
    Public Property MetaTag As String

    ''' <summary>
    ''' Set to an empty list in the constructor, so it is not Nothing on a new instance and
    ''' serializes as an empty array.
    ''' </summary>
    Public Property InvoiceDetails As List(Of InvoiceDetail)

    Public Sub New()
        InvoiceDetails = New List(Of InvoiceDetail)
    End Sub

    Public Function Create(RestURL As String,
                    APIToken As String,
                    Optional ReturnInvoiceDetails As Boolean = False,
                    Optional logger As ILogger = Nothing) As PFDataResponse

        If logger Is Nothing Then logger = NullLogger.Instance

        Dim rma As New RentManagerAPIHelper
        Dim pfr As New PFDataResponse
        Dim RequestPath As String
        Dim JSONData As String
        Dim returnCode As RMAPIResponse

        ' With ReturnInvoiceDetails set, the request asks the API to embed InvoiceDetails in its
        ' reply.
        RequestPath = "/Invoices" & If(ReturnInvoiceDetails, "?embeds=InvoiceDetails", String.Empty)
        ' DateTime values are treated as Unspecified kind, so they are written without a time zone
        ' offset.
        Dim jsonSerializerSettings As New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified}
        ' The whole instance is serialized, including InvoiceDetails and MetaTag.
        JSONData = Newtonsoft.Json.JsonConvert.SerializeObject(Me, jsonSerializerSettings)

        returnCode = rma.PostRentManagerData(RestURL, APIToken, RequestPath, JSONData, logger)
        pfr.ProcessRMAPIError(returnCode)
        Create = pfr
    End Function

    ''' <summary>
    ''' The body is a JSON array of all the given invoices sent in one request, and one
    ''' PFDataResponse covers the whole batch.
    ''' </summary>
    Public Function CreateInvoices(RestURL As String, APIToken As String, Invoices As List(Of Invoice), Optional ReturnInvoiceDetails As Boolean = False, Optional logger As ILogger = Nothing) As PFDataResponse
        'This uses the endpoint which accepts a list
        If logger Is Nothing Then logger = NullLogger.Instance

        Dim rma As New RentManagerAPIHelper
        Dim pfr As New PFDataResponse
        Dim RequestPath As String
        Dim JSONData As String
        Dim returnCode As RMAPIResponse

        RequestPath = "/Invoices" & If(ReturnInvoiceDetails, "?embeds=InvoiceDetails", String.Empty)
        Dim jsonSerializerSettings As New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified}
        JSONData = JsonConvert.SerializeObject(Invoices, jsonSerializerSettings)

        returnCode = rma.PostRentManagerData(RestURL, APIToken, RequestPath, JSONData, logger)
        pfr.ProcessRMAPIError(returnCode)
        Return pfr
    End Function

    ''' <summary>
    ''' Sums Quantity times UnitCost over the given invoice's details, not this instance's; for
    ''' example, 2 at 12.50 plus 1 at 5.00 gives 30.00, and an empty list gives 0.
    ''' </summary>
    Public Function GetInvoiceTotalFromDetails(Invoice As Invoice) As Decimal

        Dim invtotal As Decimal = 0
        For Each invdetail As InvoiceDetail In Invoice.InvoiceDetails

            invtotal = invtotal + (invdetail.Quantity * invdetail.UnitCost)

        Next
        Return invtotal

    End Function

    Public Function DeleteInvoice(RestURL As String, APIToken As String, InvoiceID As Integer) As PFDataResponse
        Dim pfr As New PFDataResponse
        Dim rma As New RentManagerAPIHelper
        Dim returnCode As RMAPIResponse
        Dim RequestPath As String

        RequestPath = "/Invoices/" & InvoiceID.ToString
        returnCode = rma.DeleteRentManagerData(RestURL, APIToken, RequestPath)
        pfr.ProcessRMAPIError(returnCode)
        Return pfr

    End Function

    ''' <summary>
    ''' ToDate defaults to Nothing, which for DateTime is its minimum value; that value leaves the
    ''' range open-ended.
    ''' </summary>
    Public Function GetInvoicesForDateRange(ConnectionString As String, FromDate As DateTime, Optional ToDate As DateTime = Nothing) As DataTable
        Dim lm As New MySQLHelper
        Dim rdt As DataTable
        Dim Query As String

        ' Only the date part of each bound is written into the query, as a yyyy-MM-dd literal.
        Query = "SELECT * from Invoices I WHERE I.InvoiceDate >= '" & FromDate.ToString("yyyy-MM-dd") & "' "

        If ToDate <> Nothing Then Query = Query & "AND I.InvoiceDate <= '" & ToDate.ToString("yyyy-MM-dd") & "' "

        rdt = lm.GetDataTable(ConnectionString, Query)

        Return rdt
    End Function

    Public Function GetReport(RestURL As String, APIToken As String, InvoiceID As Integer) As PFDataResponse

        Dim rmah As New RentManagerAPIHelper

        Dim PFR As New PFDataResponse
        Dim RequestPath As String
        Dim rmar As RMAPIResponse

        ' The report and the InvoiceID parameter are fixed here; ReturnPDFUrl asks for a link to
        ' the PDF rather than its content.
        RequestPath = "/Reports/644/RunReport?parameters=InvoiceID," & InvoiceID.ToString & "&GetOptions=ReturnPDFUrl"
        rmar = rmah.GetRentManagerData(RestURL, APIToken, RequestPath)
        PFR.ProcessRMAPIError(rmar)

        If PFR.ReturnCode = 0 Then
            ' On success, the JSON reply is also copied into ReturnDataAsString for callers that
            ' read the string form.
            PFR.ReturnDataAsString = PFR.ReturnDataAsJSON
        End If

        Return PFR

    End Function

    Public Function SaveReportToLocalFile(RestURL As String, APIToken As String, InvoiceID As Integer, LocalFilePath As String, Optional logger As ILogger = Nothing) As PFDataResponse
        Dim rmah As New RentManagerAPIHelper
        If logger Is Nothing Then logger = NullLogger.Instance

        ' Runs the same report as GetReport, but ReturnPDFStream asks for the PDF content, which
        ' the helper writes to LocalFilePath.
        Dim z As String = RestURL & "/Reports/644/RunReport?parameters=InvoiceID," & InvoiceID.ToString & "&GetOptions=ReturnPDFStream"

        Return rmah.CreateLocalFileFromRentManagerUrl(z, LocalFilePath, APIToken, Nothing, logger)
    End Function


End Class
