' Describes one email message and sends it in one of two ways. SendEmail serializes the whole
' object to JSON with Newtonsoft.Json and posts it to /Emails/SendEmail through
' RentManagerAPIHelper, then passes the API reply to a PFDataResponse. The SMTP settings carry
' JsonIgnore, so they stay out of that payload. SendSMTPEmail instead builds a MailMessage and
' sends it directly through SmtpClient, using those SMTP settings.
Imports RenriBex.RentManagerAPIHelper
Imports Newtonsoft.Json

Public Class Emails

    Private _ToAddresses As String
    Public Property ToAddresses() As String
        Get
            Return _ToAddresses
        End Get
        Set(ByVal value As String)
            _ToAddresses = value
        End Set
    End Property

    Private _BCC As String
    Public Property BCC() As String
        Get
            Return _BCC
        End Get
        Set(ByVal value As String)
            _BCC = value
        End Set
    End Property

    Private _CC As String
    Public Property CC() As String
        Get
            Return _CC
        End Get
        Set(ByVal value As String)
            _CC = value
        End Set
    End Property

    Private _Subject As String
    Public Property Subject() As String
        Get
            Return _Subject
        End Get
        Set(ByVal value As String)
            _Subject = value
        End Set
    End Property

    Private _FromAddress As String
    Public Property FromAddress() As String
        Get
            Return _FromAddress
        End Get
        Set(ByVal value As String)
            _FromAddress = value
        End Set
    End Property

    Private _FromName As String
    Public Property FromName() As String
        Get
            Return _FromName
        End Get
        Set(ByVal value As String)
            _FromName = value
        End Set
    End Property

    Private _BodyText As String
    Public Property BodyText() As String
        Get
            Return _BodyText
        End Get
        Set(ByVal value As String)
            _BodyText = value
        End Set
    End Property

    Private _IsHTML As Boolean
    Public Property IsHTML() As Boolean
        Get
            Return _IsHTML
        End Get
        Set(ByVal value As Boolean)
            _IsHTML = value
        End Set
    End Property

    ''' <summary>
    ''' This field and the two below default the direct SMTP path; JsonIgnore on their properties
    ''' keeps them out of the JSON built by SendEmail.
    ''' </summary>
    Private _SMTPHost As String = "smtp.office365.com"
    <JsonIgnore> Public Property SMTPHost() As String
        Get
            Return _SMTPHost
        End Get
        Set(ByVal value As String)
            _SMTPHost = value
        End Set
    End Property

    ''' <summary>
    ''' Port 587 with SSL enabled is the usual mail submission setup, where SmtpClient upgrades the
    ''' connection with STARTTLS.
    ''' </summary>
    Private _SMTPPort As Integer = 587
    <JsonIgnore> Public Property SMTPPort() As Integer
        Get
            Return _SMTPPort
        End Get
        Set(ByVal value As Integer)
            _SMTPPort = value
        End Set
    End Property

    Private _SMTPEnableSsl As Boolean = True
    <JsonIgnore> Public Property SMTPEnableSsl() As Boolean
        Get
            Return _SMTPEnableSsl
        End Get
        Set(ByVal value As Boolean)
            _SMTPEnableSsl = value
        End Set
    End Property

    Public Function SendEmail(ByVal RestURL As String, ByVal APIToken As String) As PFDataResponse
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim PFDataResponse As New PFDataResponse

        ' Serializing Me turns each public property without JsonIgnore, including addresses,
        ' subject, body and IsHTML, into a payload field.
        Dim JSONPayload As String = JsonConvert.SerializeObject(Me)
        Dim Urn As String = "/Emails/SendEmail"
        Dim RMAPIResponse As RMAPIResponse = RMAPIHelper.PostRentManagerData(RestURL, APIToken, Urn, JSONPayload, Nothing)

        PFDataResponse.ProcessRMAPIError(RMAPIResponse, False)

        Return PFDataResponse
    End Function

    Function SendSMTPEmail() As Integer
        Dim SMTP As New System.Net.Mail.SmtpClient
        Dim NewMsg As New Net.Mail.MailMessage

        SMTP.UseDefaultCredentials = False
        SMTP.Credentials = New System.Net.NetworkCredential("mailer@mail.example", "XXXXXXXX")
        SMTP.Host = Me.SMTPHost
        SMTP.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
        SMTP.Port = Me.SMTPPort
        SMTP.EnableSsl = Me.SMTPEnableSsl

        NewMsg = New System.Net.Mail.MailMessage
        NewMsg.From = New Net.Mail.MailAddress(Me.FromAddress)
        NewMsg.Subject = Me.Subject
        NewMsg.IsBodyHtml = Me.IsHTML
        NewMsg.Body = Me.BodyText
        ' MailAddressCollection.Add accepts a comma-separated string, so ToAddresses may hold
        ' several recipients; CC, BCC and FromName are not used on this path.
        NewMsg.To.Add(Me.ToAddresses)
        ' Send throws on failure, so the 0 returned below only means that no exception occurred.
        SMTP.Send(NewMsg)
        NewMsg = Nothing
        Return 0
    End Function

End Class
