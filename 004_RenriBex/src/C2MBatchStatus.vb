' Maps a batchjob XML element to an object through XmlSerializer attributes. Each date is held as
' a nullable Date that the serializer skips, and a paired string property carries it in and out of
' the XML, so both sides read and write the same backing field. The flags, id, error text and the
' list of C2MJobs map straight to child elements.
Imports System.Xml.Serialization

<XmlRoot(ElementName:="batchjob")>
Public Class C2MBatchStatus

    ''' <summary>
    ''' The zzz part writes a colon-separated offset such as +02:00, taken from the machine's time
    ''' zone rather than stored with the Date.
    ''' </summary>
    Private Const _dateTimeFormatFormat As String = "yyyy-MM-ddTHH:mm:sszzz"

    ''' <summary>
    ''' The serializer skips the nullable Date, so CompletedAtString is the only way this value
    ''' reaches the XML.
    ''' </summary>
    <XmlIgnore()>
    Public Property CompletedAt As Date?
        Get
            Return _CompletedAt
        End Get
        Set(value As Date?)
            _CompletedAt = value
        End Set
    End Property
    Private _CompletedAt As Date?

    <XmlElement(ElementName:="completedAt")>
    Public Property CompletedAtString As String
        Get
            ' Returning Nothing makes XmlSerializer leave out the completedAt element entirely.
            If Not CompletedAt.HasValue Then Return Nothing
            Return CompletedAt.Value.ToString(_dateTimeFormatFormat)
        End Get
        Set(value As String)
            Dim tmp As Date = Nothing
            ' TryParse reads the text with the current culture; text it cannot parse, including a
            ' missing or empty element, leaves the date unset instead of failing deserialization.
            If Date.TryParse(value, tmp) Then
                CompletedAt = tmp
            Else
                CompletedAt = Nothing
            End If
        End Set
    End Property

    <XmlIgnore()>
    Public Property CreatedAt As Date?
        Get
            Return _CreatedAt
        End Get
        Set(value As Date?)
            _CreatedAt = value
        End Set
    End Property
    Private _CreatedAt As Date?

    ''' <summary>
    ''' Works like CompletedAtString, reading and writing the CreatedAt field.
    ''' </summary>
    <XmlElement(ElementName:="createdAt")>
    Public Property CreatedAtString As String
        Get
            If Not CreatedAt.HasValue Then Return Nothing
            Return CreatedAt.Value.ToString(_dateTimeFormatFormat)
        End Get
        Set(value As String)
            Dim tmp As Date = Nothing
            If Date.TryParse(value, tmp) Then
                CreatedAt = tmp
            Else
                CreatedAt = Nothing
            End If
        End Set
    End Property

    <XmlElement(ElementName:="errorMessage")>
    Public Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
        Set(value As String)
            _ErrorMessage = value
        End Set
    End Property
    Private _ErrorMessage As String

    ''' <summary>
    ''' XmlSerializer accepts only true, false, 1 or 0 as text for these boolean elements.
    ''' </summary>
    <XmlElement(ElementName:="received")>
    Public Property Received As Boolean
        Get
            Return _Received
        End Get
        Set(value As Boolean)
            _Received = value
        End Set
    End Property
    Private _Received As Boolean

    <XmlElement(ElementName:="submitted")>
    Public Property Submitted As Boolean
        Get
            Return _Submitted
        End Get
        Set(value As Boolean)
            _Submitted = value
        End Set
    End Property
    Private _Submitted As Boolean

    <XmlElement(ElementName:="hasErrors")>
    Public Property HasErrors As Boolean
        Get
            Return _HasErrors
        End Get
        Set(value As Boolean)
            _HasErrors = value
        End Set
    End Property
    Private _HasErrors As Boolean

    <XmlElement(ElementName:="id")>
    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property
    Private _Id As Integer

    ''' <summary>
    ''' With XmlElement on a list, each job appears as a repeated jobs element directly under
    ''' batchjob, with no wrapping element.
    ''' </summary>
    <XmlElement(ElementName:="jobs")>
    Public Property Jobs As List(Of C2MJobs)
        Get
            Return _Jobs
        End Get
        Set(value As List(Of C2MJobs))
            _Jobs = value
        End Set
    End Property
    Private _Jobs As List(Of C2MJobs)

End Class
