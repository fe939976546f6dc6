' Models a history record with its metadata and an optional list of attachments, written to JSON
' with System.Text.Json.
Imports System.Text.Json.Serialization

Public Class HistoryAttachment

    Public Property HistoryID As Integer?
    Public Property HistoryCategoryID As Integer
    Public Property HistoryDate As Date
    Public Property Note As String
    Public Property CreateUserID As Integer?
    Public Property UpdateUserID As Integer?
    Public Property ParentID As Integer
    Public Property MetaTag As String
    Public Property CreateDate As Date?
    Public Property UpdateDate As Date?
    Public Property EntityType As String

    ''' <summary>
    ''' When HistoryAttachments is Nothing, System.Text.Json leaves the property out of the written
    ''' JSON instead of writing null.
    ''' </summary>
    <JsonIgnore(Condition:=JsonIgnoreCondition.WhenWritingNull)>
    Public Property HistoryAttachments As IList(Of HistoryAttachmentDetail)

End Class
