''' <summary>
''' Letter recipient whose constructors forward to the base class, which splits address text into
''' street lines; this subclass adds start and end page numbers.
''' </summary>
Public Class AddressWizardLetterRecipients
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

    Public Property PageNumStart As Integer
    Public Property PageNumEnd As Integer

End Class
