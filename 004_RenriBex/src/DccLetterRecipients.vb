''' <summary>
''' Letter recipient whose constructors only forward to the base class for address splitting, and
''' which adds a company identifier plus integer document and batch identifiers.
''' </summary>
Public Class DccLetterRecipients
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

#Region "Properties"
    Public Property CompanyId As String
    Public Property DocumentId As Integer
    Public Property BatchId As Integer
#End Region

End Class
