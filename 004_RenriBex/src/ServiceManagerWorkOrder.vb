' Work order model whose public properties double as the JSON body sent to a REST API. Each API
' method builds an endpoint path, calls the API helper and passes the RMAPIResponse to
' PFDataResponse.ProcessRMAPIError; all but GetWorkOrdersForServiceIssue return that status
' object, while it returns a DataTable built from the response. Only AddWorkOrderToServiceIssue
' reads this instance's properties; the rest work on their arguments, and
' GetWorkOrdersForDateRange queries MySQL directly.
Imports System.Data
Imports System.Security.Policy
Imports System.Web.Helpers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RenriBex.PfConstants

Public Class ServiceManagerWorkOrder

    Public Property ServiceManagerIssueWorkOrderID As Integer
    Public Property ServiceManagerIssueID As Integer
    Public Property HasInvoiceLink As Boolean
    Public Property InvoiceID As Integer
    Public Property InvoiceDetailID As Integer
    Public Property HasVendorBillLink As Boolean
    Public Property VendorBillID As Integer
    Public Property HasOwnerBillLink As Boolean
    Public Property OwnerBillID As Integer
    Public Property PayeeAccountID As Integer
    Public Property PropertyID As Integer
    Public Property UnitID As Integer
    Public Property JobID As Integer
    Public Property Description As String
    Public Property Quantity As Decimal
    Public Property Cost As Decimal
    Public Property Price As Decimal
    Public Property InventoryItemID As Integer

    Public Function AddWorkOrderToServiceIssue(RestURL As String, APIToken As String) As PFDataResponse
        Dim pfProcessStatusResponse As New PFDataResponse()

        Dim helper As New RentManagerAPIHelper
        ' The issue ID goes in the path, e.g. 42 gives /ServiceManagerIssues/42/WorkOrders, yet
        ' the body still carries every property, including IDs left at zero.
        Dim endPoint As String = $"/ServiceManagerIssues/{ServiceManagerIssueID.ToString()}/WorkOrders"

        Dim PostObj = JsonConvert.SerializeObject(Me)

        Dim d As RMAPIResponse = helper.PostRentManagerData(RestURL, APIToken, endPoint, PostObj, Nothing)

        pfProcessStatusResponse.ProcessRMAPIError(d, False)

        Return pfProcessStatusResponse
    End Function

    Public Function AddWorkOrdersToServiceIssues(RestURL As String, APIToken As String, WorkOrders As List(Of ServiceManagerWorkOrder)) As PFDataResponse
        Dim helper As New RentManagerAPIHelper
        Dim pfProcessStatusResponse As New PFDataResponse()
        Dim endPoint As String = $"/ServiceManagerIssueWorkOrders"
        ' Batch post: each work order carries its own ServiceManagerIssueID, and DateTime values
        ' are written without time-zone conversion.
        Dim settings As New JsonSerializerSettings With {.DateTimeZoneHandling = DateTimeZoneHandling.Unspecified}
        Dim PostObj = JsonConvert.SerializeObject(WorkOrders, settings)

        Dim d As RMAPIResponse = helper.PostRentManagerData(RestURL, APIToken, endPoint, PostObj, Nothing)
        pfProcessStatusResponse.ProcessRMAPIError(d, False)

        Return pfProcessStatusResponse
    End Function

    Public Function GetWorkOrdersForDateRange(ConnectionString As String, FromDate As DateTime, Optional ToDate As Date = Nothing) As DataTable
        Dim mySQL As New MySQLHelper
        ' Only the date part of CreateDate is compared, so both bounds are inclusive whole days
        ' whatever time FromDate holds.
        Dim SQL As String = $"SELECT * from ServiceManagerItems I WHERE Date(I.CreateDate) >= '{FromDate.ToString("yyyy-MM-dd")}' "

        ' An omitted ToDate is Nothing, i.e. DateTime.MinValue, which skips the upper bound;
        ' passing MinValue explicitly does the same.
        If ToDate <> Nothing Then
            SQL &= $"AND Date(I.CreateDate) <= '{ToDate.ToString("yyyy-MM-dd")}' "
        End If

        Return mySQL.GetDataTable(ConnectionString, SQL)
    End Function

    Public Function DeleteWorkOrder(RestURL As String, APIToken As String, ServiceManagerIssueWorkOrderID As Integer) As PFDataResponse
        Dim pfProcessStatusResponse As New PFDataResponse()

        Dim helper As New RentManagerAPIHelper
        Dim response As RMAPIResponse

        ' Uses the parameter, which shadows the ServiceManagerIssueWorkOrderID property, so this
        ' instance's own ID plays no part.
        Dim endPoint As String = $"/ServiceManagerIssueWorkOrders/{ServiceManagerIssueWorkOrderID.ToString()}"

        response = helper.DeleteRentManagerData(RestURL, APIToken, endPoint)
        pfProcessStatusResponse.ProcessRMAPIError(response, False)

        Return pfProcessStatusResponse
    End Function

    Public Function GetWorkOrdersForServiceIssue(RestURL As String, APIToken As String, IssueID As Integer) As DataTable
        Dim helper As New RentManagerAPIHelper
        Dim pfProcessStatusResponse As New PFDataResponse()

        Dim response As RMAPIResponse

        Dim dTable As New DataTable
        Dim endPoint As String

        ' Embeds the vendor and limits the fields to those copied into the table below.
        endPoint = $"/ServiceManagerIssues/{IssueID.ToString()}/WorkOrders?embeds=Vendor&fields=Cost,Description,Price,Quantity,ServiceManagerIssueID,Vendor.VendorID,Vendor.Name"

        response = helper.GetRentManagerData(RestURL, APIToken, endPoint)

        pfProcessStatusResponse.ProcessRMAPIError(response, False)

        ' The five columns are added before the result is checked, so a failed call or an empty
        ' body returns the same schema with no rows.
        dTable.Columns.Add("ServiceManagerIssueID", Type.GetType("System.Int32"))
        dTable.Columns.Add("Vendor", Type.GetType("System.String"))
        dTable.Columns.Add("Cost", Type.GetType("System.Decimal"))
        dTable.Columns.Add("Price", Type.GetType("System.Decimal"))
        dTable.Columns.Add("Description", Type.GetType("System.String"))

        If pfProcessStatusResponse.ReturnCode = 0 And Not String.IsNullOrEmpty(response.ReturnData) Then
            Dim jItems As JArray
            jItems = JArray.Parse(response.ReturnData)

            ' Each array element is cast to a JObject; rows keep the response order.
            For Each jToken As JObject In jItems


                Dim dRow As DataRow = dTable.NewRow

                dRow("ServiceManagerIssueID") = jToken("ServiceManagerIssueID")
                dRow("Description") = jToken("Description")

                Dim Q As Decimal
                Dim C As Decimal
                Dim P As Decimal

                Q = jToken("Quantity")
                C = jToken("Cost")
                P = jToken("Price")

                ' Cost and Price hold line totals, not unit values: quantity 2 at cost 15.50 and
                ' price 20 gives 31.00 and 40.
                dRow("Cost") = Q * C
                dRow("Price") = Q * P

                Dim pTOken As JObject = jToken("Vendor")
                ' Only the vendor name from the embedded Vendor object is kept; VendorID is
                ' requested but not stored.
                dRow("Vendor") = pTOken("Name")


                dTable.Rows.Add(dRow)
            Next
        End If


        Return dTable
    End Function
End Class
