' Reads inventory items from the Rent Manager REST API and turns the JSON reply into a DataTable.
' Both methods follow the same path: build a request path with a field list, fetch it through
' RentManagerAPIHelper, pass the reply to PFDataResponse for error handling, then fill a table
' with the columns InventoryItemID, Name and IncomeChargeTypeID. On an error or an empty reply,
' the table is still returned with its columns but no rows.
Option Strict On
Option Explicit On

Imports Alvinex.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data

Public Class InventoryItem
    ''' <summary>
    ''' Initializes a new instance of the <see cref="InventoryItem"/> class.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Function GetInventoryItems(RestURL As String, APIToken As String, Optional ActiveOnly As Boolean = True) As System.Data.DataTable
        Dim rma As New RentManagerAPIHelper
        Dim pfr As New PFDataResponse

        Dim RequestPath As String
        Dim returnCode As RMAPIResponse
        Dim rdt As New System.Data.DataTable
        Dim jarray As JArray
        Dim jo As JObject
        Dim nr As System.Data.DataRow

        ' Only the three fields the table holds are requested; with ActiveOnly set, a filter on
        ' IsActive equal to True is appended.
        RequestPath = "/InventoryItem?fields=IncomeChargeTypeID,InventoryItemID,Name" & If(ActiveOnly, "&filters=IsActive,eq,True", String.Empty)
        returnCode = rma.GetRentManagerData(RestURL, APIToken, RequestPath)
        pfr.ProcessRMAPIError(returnCode)
        rdt.Columns.Add("InventoryItemID", Type.GetType("System.Int32"))
        rdt.Columns.Add("Name", Type.GetType("System.String"))
        rdt.Columns.Add("IncomeChargeTypeID", Type.GetType("System.Int32"))

        ' And does not short-circuit, so ReturnData is read even when the error check has already
        ' failed.
        If pfr.ReturnCode = 0 And Not String.IsNullOrEmpty(returnCode.ReturnData) Then
            jarray = JArray.Parse(returnCode.ReturnData)
            ' The reply is expected to be a JSON array of objects; each element becomes one row.
            For Each jo In jarray
                nr = rdt.NewRow
                nr.Item("InventoryItemID") = jo("InventoryItemID")
                nr.Item("Name") = jo("Name")
                nr.Item("IncomeChargeTypeID") = jo("IncomeChargeTypeID")
                rdt.Rows.Add(nr)
            Next
        End If
        Return rdt
    End Function

    Public Function GetInventoryItem(RestURL As String, APIToken As String, InventoryItemID As Integer) As System.Data.DataTable
        Dim rma As New RentManagerAPIHelper
        Dim pfr As New PFDataResponse

        Dim RequestPath As String
        Dim returnCode As RMAPIResponse
        Dim rdt As New System.Data.DataTable
        Dim jo As JObject
        Dim nr As System.Data.DataRow

        RequestPath = "/InventoryItem/" & InventoryItemID.ToString & "?fields=IncomeChargeTypeID,InventoryItemID,Name"
        returnCode = rma.GetRentManagerData(RestURL, APIToken, RequestPath)
        pfr.ProcessRMAPIError(returnCode)
        rdt.Columns.Add("InventoryItemID", Type.GetType("System.Int32"))
        rdt.Columns.Add("Name", Type.GetType("System.String"))
        rdt.Columns.Add("IncomeChargeTypeID", Type.GetType("System.Int32"))

        If pfr.ReturnCode = 0 And Not String.IsNullOrEmpty(returnCode.ReturnData) Then
            ' A single item is requested by ID, so the reply is parsed as one object and yields at
            ' most one row.
            jo = JObject.Parse(returnCode.ReturnData)
            nr = rdt.NewRow
            nr.Item("InventoryItemID") = jo("InventoryItemID")
            nr.Item("Name") = jo("Name")
            nr.Item("IncomeChargeTypeID") = jo("IncomeChargeTypeID")
            rdt.Rows.Add(nr)
        End If
        Return rdt
    End Function

End Class
