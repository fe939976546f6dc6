' Checks whether mail sending can go ahead, collecting every problem as a SendMailResult instead
' of stopping at the first. The constructor stores billing settings, the token provider, client
' data, the return-address choice and the recipient list. Validate checks the token, the vendor
' ID, the client and the return address, then looks for recipients that share a RecipientID. The
' result succeeds only when no check adds an entry, and its Value holds the list of problems
' found, which is empty on success.
Imports System.Linq
Imports Alvinex.Core.Models
Imports Alvinex.Core.Models.SendMail
Imports Alvinex.Core.Models.Services

Public Class RentManagerMailValidationHelper(Of TRecipient As IMailRecipient)

    Private _mailingGLAccountIDToBillPropertyManagementCompany As Integer = -1

    ''' <summary>
    ''' -1 marks an unset vendor, and Validate reports a missing administration setting while it
    ''' stays -1.
    ''' </summary>
    Private _alvinexVendorID As Integer = -1

    Private _chargeResident As Boolean = False

    Private _mailingChargeTypeIDTenant As Integer = -1

    Private _chargeOwner As Boolean = False

    Private _mailingGLAccountID As Integer = -1

    Private _apiResultFailureConstant As String = Nothing

    Private _rentManagerAlvinexTokenProvider As IRentManagerAlvinexTokenProvider = Nothing

    Private _client As ClientInfo

    ''' <summary>
    ''' Validate demands a stored return address only when this equals 1.
    ''' </summary>
    Private _returnAddressMethod As ReturnAddressMethod

    Private ReadOnly _returnAddress As Address

    Private _recipients As IList(Of TRecipient)

    Public Sub New(mailingGLAccountIDToBillPropertyManagementCompany As Integer, alvinexVendorID As Integer,
                   chargeResident As Boolean, mailingChargeTypeIDTenant As Integer, chargeOwner As Boolean,
                   mailingGLAccountID As Integer, apiResultFailureConstant As String,
                   rentManagerAlvinexTokenProvider As IRentManagerAlvinexTokenProvider, client As ClientInfo,
                   returnAddressMethod As ReturnAddressMethod, returnAddress As Address,
                   recipients As IList(Of TRecipient))

        _mailingGLAccountIDToBillPropertyManagementCompany = mailingGLAccountIDToBillPropertyManagementCompany

        _alvinexVendorID = alvinexVendorID

        _chargeResident = chargeResident

        _mailingChargeTypeIDTenant = mailingChargeTypeIDTenant

        _chargeOwner = chargeOwner

        _mailingGLAccountID = mailingGLAccountID

        _apiResultFailureConstant = apiResultFailureConstant

        _rentManagerAlvinexTokenProvider = rentManagerAlvinexTokenProvider

        _client = client

        _returnAddressMethod = returnAddressMethod

        _returnAddress = returnAddress

        _recipients = recipients

    End Sub

    Public Function Validate() As PFResult(Of IList(Of SendMailResult(Of TRecipient)))
        Dim sendMailValidation = New PFResult(Of IList(Of SendMailResult(Of TRecipient)))
        Dim validationResult As New List(Of SendMailResult(Of TRecipient))

        ' An empty or missing token adds an entry, and checking continues so that all problems are
        ' reported together.
        If String.IsNullOrEmpty(_rentManagerAlvinexTokenProvider.TokenInstance) Then
            validationResult.Add(New SendMailResult(Of TRecipient) With {
                        .ApiResponse = _apiResultFailureConstant,
                        .ItemMessage = "Unable to Bill owners or tenants at this time, please try again later.",
                        .ConclusionMessage = "Unable to generate a billing authentication token."
                    })
        End If

        If _alvinexVendorID = -1 Then validationResult.Add(CreateSettingError("Alvinex Vendor"))

        If _client Is Nothing Then
            validationResult.Add(New SendMailResult(Of TRecipient) With {
                        .ApiResponse = _apiResultFailureConstant,
                        .ItemMessage = "Could not get client information for return address."
                    })
        End If

        ' Only method value 1 needs the stored address. Other values pass this check even when the
        ' address is Nothing.
        If _returnAddressMethod = 1 AndAlso _returnAddress Is Nothing Then

            validationResult.Add(New SendMailResult(Of TRecipient) With {
                .ApiResponse = _apiResultFailureConstant,
                .ItemMessage = "Could not get ""This Property"" information for return address."
            })
        End If

        sendMailValidation.Value = validationResult

        ' Success is decided here from the settings checks alone, and the duplicate scan below can
        ' still override it.
        If validationResult.Count = 0 Then
            sendMailValidation.IsSuccess = True
        Else
            sendMailValidation.Message = "The given parameters do not pass validation. See value for details."
        End If

        ' Groups recipients by RecipientID and keeps the keys seen more than once; IDs 7, 7, 9
        ' give just 7. The query is deferred, so it is evaluated once by Count and again by the
        ' loop.
        Dim multiUnit = _recipients _
            .GroupBy(Function(i) i.RecipientID) _
            .Where(Function(g) g.Count() > 1) _
            .Select(Function(g) g.Key)

        If multiUnit.Count <> 0 Then
            ' Duplicates fail the whole validation even when every settings check passed. In that
            ' case the failure Message above was never set, so the result fails without a Message.
            sendMailValidation.IsSuccess = False

            For Each unit In multiUnit
                ' Reports one entry per duplicated ID, using the first matching recipient for the
                ' name and the Recipient reference; IDs 7, 7, 9 give one entry, for the first
                ' recipient with ID 7.
                Dim recipient = _recipients.Where(Function(x) x.RecipientID = unit).First()
                ' Adds to the same list already assigned to Value, so these entries sit after any
                ' settings errors.
                sendMailValidation.Value.Add(New SendMailResult(Of TRecipient) With {
                    .ApiResponse = _apiResultFailureConstant,
                    .IsSuccess = False,
                    .ItemMessage = String.Format("Send Mail to {0}", recipient.FullNameWithSpace),
                    .ConclusionMessage = String.Format("Please send letters to {0}'s units individually.", recipient.FullNameWithSpace),
                    .Recipient = recipient
                    })
            Next
        End If

        Return sendMailValidation
    End Function

    ''' <summary>
    ''' Builds the shared entry for a missing administration setting, naming that setting in the
    ''' conclusion text.
    ''' </summary>
    Private Function CreateSettingError(settingHeader As String) As SendMailResult(Of TRecipient)
        Return New SendMailResult(Of TRecipient) With {
            .ApiResponse = _apiResultFailureConstant,
            .IsSuccess = False,
            .ItemMessage = "Missing settings; unable to send mail.",
            .ConclusionMessage = $"'{settingHeader}' must be set in the Administration Settings."
        }
    End Function
End Class
