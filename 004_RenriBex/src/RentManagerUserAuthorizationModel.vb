''' <summary>
''' Credential bundle that Security fills and passes to RentManagerAPIHelper's authorize calls.
''' </summary>
Public Class RentManagerUserAuthorizationModel
    Public Property UserName As String
    Public Property Password As String
    Public Property LocationID As Integer
End Class
