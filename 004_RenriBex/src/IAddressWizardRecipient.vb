''' <summary>
''' Recipient with a return address that also has a validity flag, a page number and two street
''' lines.
''' </summary>
Public Interface IAddressWizardRecipient
    Inherits IRecipientWithReturnAddress
    Property IsValid() As Boolean
    Property PageNum() As Integer
    Property Street1() As String
    Property Street2() As String
End Interface
