''' <summary>
''' Holds one line of a vendor credit, tied to its parent credit by ID, with its date, property,
''' unit, amount, comment, GL account and 1099 flag.
''' </summary>
Public Class VendorCreditDetail
    Public Property VendorCreditDetailID As Integer
    Public Property VendorCreditID As Integer
    Public Property TransactionDate As Date
    Public Property PropertyID As Integer
    Public Property UnitID As Integer
    Public Property Is1099 As Boolean
    Public Property Amount As Decimal
    Public Property Comment As String
    Public Property GLAccountID As Integer
End Class
