''' <summary>
''' Holds a client's GLAccountID and VendorID pairing plus a flag; it carries data only.
''' </summary>
Public Class ClientGLAccount

#Region "Properties"
    Public Property ClientID As Integer
    Public Property GLAccountID As Integer
    Public Property VendorID As Integer
    Public Property IsPropertyManagementCompanyCreditCard As Boolean
#End Region
#Region "Subs/Functions"

#End Region


End Class
