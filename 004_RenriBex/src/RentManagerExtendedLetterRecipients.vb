''' <summary>
''' Letter recipient whose constructors forward to the base address splitting and then assign a new
''' LetterRecipientInfo, so RecipientInfo is never Nothing right after construction.
''' </summary>
Public Class RentManagerExtendedLetterRecipients
    Inherits LetterRecipientBase

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        RecipientInfo = New LetterRecipientInfo()
    End Sub

    Public Sub New(ByVal Address As String)
        MyBase.New(Address)
        RecipientInfo = New LetterRecipientInfo()
    End Sub

    Public Sub New(ByVal Address As String, ByVal ReturnAddress As String)
        MyBase.New(Address, ReturnAddress)
        RecipientInfo = New LetterRecipientInfo()
    End Sub
#End Region

    Public Property RecipientInfo As LetterRecipientInfo

End Class
