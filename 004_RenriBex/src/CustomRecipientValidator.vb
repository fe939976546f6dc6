' Checks the preconditions for sending mail before any recipient is processed. These are a
' non-empty billing token from the token provider and client information for the return address.
Imports Alvinex.Core.Models.SendMail

Public Class CustomRecipientValidator(Of TMailRecipient As IMailRecipient)
    Implements ISendMailValidator(Of TMailRecipient)

    Private _rentManagerAlvinexTokenProvider As IRentManagerAlvinexTokenProvider = Nothing

    Private _apiResultFailureConstant As String = Nothing
    Private _client As ClientInfo = Nothing

    Public Sub New(rentManagerAlvinexTokenProvider As IRentManagerAlvinexTokenProvider, apiResultFailureConstant As String, Client As ClientInfo)
        _rentManagerAlvinexTokenProvider = rentManagerAlvinexTokenProvider
        _apiResultFailureConstant = apiResultFailureConstant
        _client = Client
    End Sub
    ''' <summary>
    ''' Builds one failure result for each check that fails; the results carry no recipient. Success
    ''' is True only when the list is empty. The list is returned as Value either way, so callers
    ''' can report each problem.
    ''' </summary>
    Public Overridable Function Validate() As PFResult(Of IList(Of SendMailResult(Of TMailRecipient))) Implements ISendMailValidator(Of TMailRecipient).Validate
        Dim result As New PFResult(Of IList(Of SendMailResult(Of TMailRecipient)))

        Dim invalidResults As New List(Of SendMailResult(Of TMailRecipient))

        ' Reads TokenInstance on every call, so a token that becomes available later lets a second
        ' Validate pass.
        If String.IsNullOrEmpty(_rentManagerAlvinexTokenProvider.TokenInstance) Then
            invalidResults.Add(New SendMailResult(Of TMailRecipient)() With {
                    .ApiResponse = _apiResultFailureConstant,
                    .ItemMessage = "Unable to Bill owners or tenants at this time, please try again later.",
                    .ConclusionMessage = "Unable to generate a billing authentication token."
                 })
        End If

        If _client Is Nothing Then
            invalidResults.Add(New SendMailResult(Of TMailRecipient)() With {
                    .ApiResponse = _apiResultFailureConstant,
                    .ItemMessage = "Could not get client information for return address."
                 })
        End If

        result.Value = invalidResults

        ' If both checks fail, the two entries appear in the order token, then client.
        If invalidResults.Count = 0 Then
            result.IsSuccess = True
        Else
            result.Message = "The given parameters do not pass validation. See value for details."
        End If

        Return result
    End Function
End Class
