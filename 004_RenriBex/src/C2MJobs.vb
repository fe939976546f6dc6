' Holds one job record read from or written to XML under the root element jobs, with each property
' mapped to a camel-case element. The three dates are kept as nullable DateTime values that
' XmlSerializer skips. Matching string properties are what get serialized: they format the date on
' output and parse it on input.
Imports System.Xml.Serialization

<XmlRoot(ElementName:="jobs")>
Public Class C2MJobs

    ''' <summary>
    ''' Custom format used when writing all three dates. Its slashes and colons come out as the
    ''' current culture's date and time separators.
    ''' </summary>
    Const _dateTimeFormatFormat As String = "MM/dd/yyyy HH:mm:ss"

    <XmlIgnore>
    Public Property CompletedDate As DateTime?

    <XmlElement(ElementName:="completedDate")>
    Public Property CompletedDateString() As String
        Get
            ' A missing date yields Nothing, so XmlSerializer writes no completedDate element.
            If CompletedDate Is Nothing Then
                Return Nothing
            Else
                Return CompletedDate.Value.ToString(_dateTimeFormatFormat)
            End If
        End Get
        Set(value As String)
            Dim Result As DateTime
            ' TryParse uses the current culture rather than the fixed write format. Empty or
            ' unparsable text clears the date instead of throwing.
            If Date.TryParse(value, Result) Then
                CompletedDate = Result
            Else
                CompletedDate = Nothing
            End If
        End Set
    End Property

    <XmlElement(ElementName:="errorMessage")>
    Public Property ErrorMessage As String

    <XmlElement(ElementName:="invoice")>
    Public Property Invoice As Double?

    <XmlElement(ElementName:="jobId")>
    Public Property JobId As Integer

    <XmlElement(ElementName:="jobIndex")>
    Public Property JobIndex As Integer

    <XmlElement(ElementName:="jobStatus")>
    Public Property JobStatus As String

    <XmlIgnore>
    Public Property MailingDate As DateTime?

    <XmlElement(ElementName:="mailingDate")>
    Public Property MailingDateString() As String
        Get
            If MailingDate Is Nothing Then
                Return Nothing
            Else
                Return MailingDate.Value.ToString(_dateTimeFormatFormat)
            End If
        End Get
        Set(value As String)
            Dim Result As DateTime
            ' Same parsing rule as CompletedDateString: unparsable text leaves MailingDate as
            ' Nothing.
            If Date.TryParse(value, Result) Then
                MailingDate = Result
            Else
                MailingDate = Nothing
            End If
        End Set
    End Property

    <XmlIgnore>
    Public Property SubmittedDate As DateTime?

    <XmlElement(ElementName:="submittedDate")>
    Public Property SubmittedDateString() As String
        Get
            If SubmittedDate Is Nothing Then
                Return Nothing
            Else
                Return SubmittedDate.Value.ToString(_dateTimeFormatFormat)
            End If
        End Get
        Set(value As String)
            Dim Result As DateTime
            ' Same parsing rule again, applied to SubmittedDate.
            If Date.TryParse(value, Result) Then
                SubmittedDate = Result
            Else
                SubmittedDate = Nothing
            End If
        End Set
    End Property

    <XmlElement(ElementName:="documentName")>
    Public Property DocumentName As String

    <XmlElement(ElementName:="projectName")>
    Public Property ProjectName As String

    <XmlElement(ElementName:="listName")>
    Public Property ListName As String

    <XmlElement(ElementName:="confirmationOfMailing")>
    Public Property ConfirmationOfMailing As Boolean

    <XmlElement(ElementName:="enclosure")>
    Public Property enclosure As Boolean

    ''' <summary>
    ''' The element cost maps to ProviderCost and jobAddressListId maps to AddressListId. Renaming
    ''' these properties must keep their ElementName values, or the fields will no longer bind.
    ''' </summary>
    <XmlElement(ElementName:="cost")>
    Public Property ProviderCost As Decimal

    <XmlElement(ElementName:="jobAddressListId")>
    Public Property AddressListId As Integer

End Class
