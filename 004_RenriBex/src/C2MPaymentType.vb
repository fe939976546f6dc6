' Reads payment types from C2MPaymentType, either one filtered by its ID or the whole list, as
' DataTables.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Public Class C2MPaymentType

    ''' <summary>
    ''' Returns a table rather than a single value; if no row matches PaymentTypeID, the table has
    ''' no rows.
    ''' </summary>
    Public Function GetPaymentType(ByVal ConnectionString As String, ByVal PaymentTypeID As Integer) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT PT.C2MPaymentTypeID, PT.C2MPaymentTypeName From C2MPaymentType PT where PT.C2MPaymentTypeID = " & PaymentTypeID.ToString & " "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function
    Public Function GetPaymentTypes(ByVal ConnectionString As String) As DataTable
        Dim sqlh As New SQLServerHelper
        Dim sql As String
        sql = "SELECT PT.C2MPaymentTypeID, PT.C2MPaymentTypeName From C2MPaymentType PT "

        Return sqlh.GetDataTable(ConnectionString, sql)

    End Function


End Class
