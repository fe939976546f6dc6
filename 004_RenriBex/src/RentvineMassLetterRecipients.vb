''' <summary>
''' Letter recipient whose constructors only forward to the base class, and which adds a subdomain
''' string and an integer letter ID.
''' </summary>
Public Class RentvineMassLetterRecipients
    Inherits LetterRecipientBase

#Region "Constructor"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Address As String)
        MyBase.New(Address)
    End Sub

    Public Sub New(ByVal Address As String, ByVal ReturnAddress As String)
        MyBase.New(Address, ReturnAddress)
    End Sub
#End Region

    Public Property Subdomain As String
    Public Property LetterID As Integer

End Class
