' Holds one invoice line as plain properties; Invoice keeps these in its InvoiceDetails list and
' totals them by multiplying Quantity by UnitCost.
Option Strict On
Option Explicit On


Imports Microsoft.VisualBasic
Imports System
Imports Alvinex.Core


Public Class InvoiceDetail
    Public Property InvoiceDetailID As Integer
    Public Property InvoiceID As Integer
    Public Property PropertyID As Integer
    Public Property AccountID As Integer
    Public Property InventoryItemID As Integer
    Public Property Comment As String
    Public Property UnitCost As Decimal
    ''' <summary>
    ''' Decimal, so fractional quantities are allowed.
    ''' </summary>
    Public Property Quantity As Decimal
    Public Property ChargeTypeID As Integer
    Public Property MetaTag As String
    ''' <summary>
    ''' MRI-139, MRI-254
    ''' </summary>
    ''' <returns></returns>
    Public Property CostCode As String

    Public Sub New()

    End Sub

End Class
