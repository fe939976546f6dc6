' Implements the send-mail validator interface by checking that billing can proceed. A billing
' token must be available, the vendor ID must be set and client information must be present. Every
' failed check adds a SendMailResult to one list, so all problems are reported at once, and the
' result succeeds only when that list is empty. Unlike the mail validation helper, it takes no
' recipients or return address, so it checks neither duplicate recipients nor the return address.
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.SendMail
Imports Alvinex.Core.Models.Services

Public Class RentManagerValidator(Of TMailRecipient As IMailRecipient)
    Implements ISendMailValidator(Of TMailRecipient)

    Private _rentManagerAlvinexTokenProvider As IRentManagerAlvinexTokenProvider = Nothing

    Private _apiResultFailureConstant As String = Nothing

    Private _mailingGLAccountIDToBillPropertyManagementCompany As Integer = -1

    ''' <summary>
    ''' -1 marks an unset vendor and makes Validate report a missing administration setting.
    ''' </summary>
    Private _alvinexVendorID As Integer = -1

    Private _chargeResident As Boolean = False

    Private _mailingChargeTypeIDTenant As Integer = -1

    Private _chargeOwner As Boolean = False

    Private _mailingGLAccountID As Integer = -1

    Private _client As ClientInfo = Nothing

    Public Sub New(rentManagerAlvinexTokenProvider As IRentManagerAlvinexTokenProvider,
                   apiResultFailureConstant As String, mailingGLAccountIDToBillPropertyManagementCompany As Integer,
                   alvinexVendorID As Integer, chargeResident As Boolean, mailingChargeTypeIDTenant As Integer,
                   chargeOwner As Boolean, mailingGLAccountID As Integer, client As ClientInfo)


        _rentManagerAlvinexTokenProvider = rentManagerAlvinexTokenProvider

        _apiResultFailureConstant = apiResultFailureConstant

        _mailingGLAccountIDToBillPropertyManagementCompany = mailingGLAccountIDToBillPropertyManagementCompany

        _alvinexVendorID = alvinexVendorID

        _chargeResident = chargeResident

        _mailingChargeTypeIDTenant = mailingChargeTypeIDTenant

        _chargeOwner = chargeOwner

        _mailingGLAccountID = mailingGLAccountID

        _client = client

    End Sub

    Public Function Validate() As PFResult(Of IList(Of SendMailResult(Of TMailRecipient))) Implements ISendMailValidator(Of TMailRecipient).Validate

        Dim sendMailValidation = New PFResult(Of IList(Of SendMailResult(Of TMailRecipient)))
        Dim validationResult = New List(Of SendMailResult(Of TMailRecipient))

        ' TokenInstance is read on each Validate call, so the check reflects the provider's token
        ' at that moment. An empty or missing token adds an error without stopping the remaining
        ' checks.
        If String.IsNullOrEmpty(_rentManagerAlvinexTokenProvider.TokenInstance) Then
            validationResult.Add(New SendMailResult(Of TMailRecipient) With {
                        .ApiResponse = _apiResultFailureConstant,
                        .ItemMessage = "Unable to Bill owners or tenants at this time, please try again later.",
                        .ConclusionMessage = "Unable to generate a billing authentication token."
                    })
        End If

        If _alvinexVendorID = -1 Then validationResult.Add(CreateSettingError("Alvinex Vendor"))

        If _client Is Nothing Then
            validationResult.Add(New SendMailResult(Of TMailRecipient) With {
                        .ApiResponse = _apiResultFailureConstant,
                        .ItemMessage = "Could not get client information for return address."
                    })
        End If

        ' Value is set to the list in every case, so callers get an empty list rather than Nothing
        ' on success.
        sendMailValidation.Value = validationResult

        ' Message is set only on failure, so a passing result carries IsSuccess True and no
        ' message.
        If validationResult.Count = 0 Then
            sendMailValidation.IsSuccess = True
        Else
            sendMailValidation.Message = "The given parameters do not pass validation. See value for details."
        End If

        Return sendMailValidation
    End Function

    ''' <summary>
    ''' Builds the standard missing-setting entry, naming the setting in the conclusion text. Here
    ''' it is used only for the vendor.
    ''' </summary>
    Private Function CreateSettingError(settingHeader As String) As SendMailResult(Of TMailRecipient)
        Return New SendMailResult(Of TMailRecipient) With {
            .ApiResponse = _apiResultFailureConstant,
            .IsSuccess = False,
            .ItemMessage = "Missing settings; unable to send mail.",
            .ConclusionMessage = $"'{settingHeader}' must be set in the Administration Settings."
        }
    End Function
End Class
