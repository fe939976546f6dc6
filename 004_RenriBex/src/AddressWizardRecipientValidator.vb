' Recipient validator that adds nothing of its own: its constructor passes the token provider,
' failure constant and client straight to CustomRecipientValidator.
Imports Alvinex.Core.Models.SendMail

Public Class AddressWizardRecipientValidator(Of TMailRecipient As IMailRecipient)
    Inherits CustomRecipientValidator(Of TMailRecipient)

    Public Sub New(rentManagerAlvinexTokenProvider As IRentManagerAlvinexTokenProvider, apiResultFailureConstant As String, Client As ClientInfo)
        MyBase.New(rentManagerAlvinexTokenProvider, apiResultFailureConstant, Client)
    End Sub
End Class
