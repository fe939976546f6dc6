' Validates recipients for a send where the return address may come from "This Property". It first
' runs the inherited recipient checks. It then adds one failure entry when that option is chosen
' but no return address was supplied. Finally it sets the overall success flag from whether any
' failure entries exist.
Imports Alvinex.Core.Interfaces.Providers.SendMail
Imports Alvinex.Core.Models.Common
Imports Alvinex.Core.Models.SendMail
Imports KellermanSoftware.AddressParser

Public Class ManageAmericaRecipientValidator(Of TMailRecipient As IMailRecipient)
    Inherits CustomRecipientValidator(Of TMailRecipient)

    Private ReadOnly _apiResultFailureConstant As String
    Private ReadOnly _returnAddressMethod As ReturnAddressMethod
    Private ReadOnly _returnAddress As Alvinex.Core.Models.Common.Address

    ''' <summary>
    ''' The failure constant goes both to the base validator and into this class's own entries, so
    ''' every failure carries the same ApiResponse value.
    ''' </summary>
    Public Sub New(rentManagerAlvinexTokenProvider As RenriBex.IRentManagerAlvinexTokenProvider,
                   apiResultFailureConstant As String,
                   Client As ClientInfo,
                   returnAddressMethod As ReturnAddressMethod,
                   returnAddress As Alvinex.Core.Models.Common.Address)
        MyBase.New(rentManagerAlvinexTokenProvider, apiResultFailureConstant, Client)
        _apiResultFailureConstant = apiResultFailureConstant
        _returnAddressMethod = returnAddressMethod
        _returnAddress = returnAddress
    End Sub

    Public Overrides Function Validate() As PFResult(Of IList(Of SendMailResult(Of TMailRecipient)))
        Dim validationResult = MyBase.Validate

        ' A missing return address only matters when the method is ThisProperty; other methods
        ' pass this check even with a null address.
        If _returnAddressMethod = ReturnAddressMethod.ThisProperty AndAlso _returnAddress Is Nothing Then
            validationResult.Value.Add((New SendMailResult(Of TMailRecipient) With {.ApiResponse = _apiResultFailureConstant, .ItemMessage = "Could not get ""This Property"" information for return address."}))
        End If

        ' Success is recomputed from the entry count and overrides any flag the base set, so any
        ' entry, from the base or from this class, makes the result fail.
        If validationResult.Value.Count = 0 Then
            validationResult.IsSuccess = True
        Else
            validationResult.IsSuccess = False
        End If

        Return validationResult
    End Function

End Class
