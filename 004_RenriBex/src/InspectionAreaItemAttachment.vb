' Holds one attachment record for an inspection area item as plain get/set properties with no
' validation. The integer fields hold identifiers and a media type code, and the Attachment
' property carries a System.Net.Mail Attachment object.
Option Strict On
Option Explicit On

Imports System.Net.Mail


Public Class InspectionAreaItemAttachment

    Private _InspectionAreaItemAttachmentID As Integer
    Private _InspectionAreaItemID As Integer
    ''' <summary>
    ''' Stored as a raw integer code; no range is checked here.
    ''' </summary>
    Private _MediaType As Integer
    Private _FileID As Integer
    ''' <summary>
    ''' Not set by this class; it stays Nothing until a caller assigns one, independently of FileID.
    ''' </summary>
    Private _Attachment As Attachment
    Private _MetaTag As String

    Public Property InspectionAreaItemAttachmentID As Integer
        Get
            Return _InspectionAreaItemAttachmentID
        End Get
        Set(value As Integer)
            _InspectionAreaItemAttachmentID = value
        End Set
    End Property

    Public Property InspectionAreaItemID As Integer
        Get
            Return _InspectionAreaItemID
        End Get
        Set(value As Integer)
            _InspectionAreaItemID = value
        End Set
    End Property

    Public Property MediaType As Integer
        Get
            Return _MediaType
        End Get
        Set(value As Integer)
            _MediaType = value
        End Set
    End Property

    Public Property FileID As Integer
        Get
            Return _FileID
        End Get
        Set(value As Integer)
            _FileID = value
        End Set
    End Property

    Public Property Attachment As Attachment
        Get
            Return _Attachment
        End Get
        Set(value As Attachment)
            _Attachment = value
        End Set
    End Property

    Public Property MetaTag As String
        Get
            Return _MetaTag
        End Get
        Set(value As String)
            _MetaTag = value
        End Set
    End Property
End Class
