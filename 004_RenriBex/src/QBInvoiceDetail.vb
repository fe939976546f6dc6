' Holds the fields of one invoice line and reads an invoice's lines back from SQL Server. The
' properties are plain stores with no checks. GetInvoiceDetailsForInvoice does not read them: it
' builds a query from its own arguments and returns the rows as a DataTable through
' SQLServerHelper.
Imports Microsoft.Data.SqlClient
Imports System.Text.Json.Serialization
Imports Newtonsoft.Json
Imports System.Data.Common
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel
Imports System.Text.Json

Public Class QBInvoiceDetail

    Private _InvoiceDetailID As Integer
    Public Property InvoiceDetailID() As Integer
        Get
            Return _InvoiceDetailID
        End Get
        Set
            _InvoiceDetailID = Value
        End Set
    End Property

    Private _InvoiceID As Integer
    Public Property InvoiceID() As Integer
        Get
            Return _InvoiceID
        End Get
        Set
            _InvoiceID = Value
        End Set
    End Property

    Private _ItemID As Integer
    Public Property ItemID() As Integer
        Get
            Return _ItemID
        End Get
        Set
            _ItemID = Value
        End Set
    End Property

    Private _Units As Integer
    Public Property Units() As Integer
        Get
            Return _Units
        End Get
        Set
            _Units = Value
        End Set
    End Property

    Private _Description As String
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set
            _Description = Value
        End Set
    End Property

    Private _Rate As Decimal
    Public Property Rate() As Decimal
        Get
            Return _Rate
        End Get
        Set
            _Rate = Value
        End Set
    End Property

    Private _CreateDate As Date
    Public Property CreateDate() As Date
        Get
            Return _CreateDate
        End Get
        Set
            _CreateDate = Value
        End Set
    End Property

    Private _UpdateDate As Date
    Public Property UpdateDate() As Date
        Get
            Return _UpdateDate
        End Get
        Set
            _UpdateDate = Value
        End Set
    End Property

    ''' <summary>
    ''' The InvoiceID parameter hides the InvoiceID property, so the filter comes only from the
    ''' caller's argument and never from this object's state. The result has one row per matching
    ''' QBInvoiceDetail record, and no rows when the invoice has no lines.
    ''' </summary>
    Public Function GetInvoiceDetailsForInvoice(ConnectionString As String, InvoiceID As Integer) As DataTable

        Dim SQLServer As New SQLServerHelper
        ' The result columns are QBInvoiceDetailID and QBInvoiceID, not the property names
        ' InvoiceDetailID and InvoiceID. Amount is computed by the database as Units times Rate
        ' and has no backing property; for example, 3 units at a rate of 12.50 give 37.50.
        Dim SQLString As String = "select ID.QBInvoiceDetailID, ID.QBInvoiceID, ID.ItemID, ID.Units, ID.Rate, (ID.Units * ID.Rate) as Amount, ID.Description, ID.CreateDate, ID.UpdateDate FROM QBInvoiceDetail ID WHERE ID.QBInvoiceID = " + InvoiceID.ToString

        ' The connection string and SQL text go to SQLServerHelper unchanged, and its table is
        ' returned as is.
        Return SQLServer.GetDataTable(ConnectionString, SQLString)

    End Function

End Class
