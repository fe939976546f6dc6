''' <summary>
''' Addressed recipient that also carries a return address.
''' </summary>
Public Interface IRecipientWithReturnAddress
    Inherits IRecipientWithAddress

    Property ReturnAddress() As ReturnAddress

End Interface
