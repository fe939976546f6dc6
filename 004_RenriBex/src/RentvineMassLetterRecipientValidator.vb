' Reruns the base recipient validation and replaces its success flag with a test on the returned
' list, so callers see success only when the base check produced no entries.
Imports Alvinex.Core.Models.Common
Imports Alvinex.Core.Models.SendMail

Public Class RentvineMassLetterRecipientValidator(Of TMailRecipient As IMailRecipient)
    Inherits CustomRecipientValidator(Of TMailRecipient)

    Private ReadOnly _apiResultFailureConstant As String
    Private ReadOnly _returnAddressMethod As ReturnAddressMethod
    Private ReadOnly _returnAddress As Address

    Public Sub New(rentManagerAlvinexTokenProvider As IRentManagerAlvinexTokenProvider, apiResultFailureConstant As String, Client As ClientInfo, returnAddressMethod As ReturnAddressMethod, returnAddress As Address)
        MyBase.New(rentManagerAlvinexTokenProvider, apiResultFailureConstant, Client)

        _apiResultFailureConstant = apiResultFailureConstant
        _returnAddressMethod = returnAddressMethod
        _returnAddress = returnAddress

    End Sub

    Public Overrides Function Validate() As PFResult(Of IList(Of SendMailResult(Of TMailRecipient)))
        Dim result As PFResult(Of IList(Of SendMailResult(Of TMailRecipient))) = MyBase.Validate()

        ' The base result's own IsSuccess is overwritten: a count of 0 gives True, and any entry,
        ' even one, gives False. Value must not be Nothing, since Count is read directly.
        If result.Value.Count = 0 Then
            result.IsSuccess = True
        Else
            result.IsSuccess = False

        End If

        Return result
    End Function

End Class
