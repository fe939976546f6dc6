''' <summary>
''' Owner prospect record with ID, names and status text, plus a method that posts history notes
''' with attachments to each prospect's Rent Manager record, grouping the attachments by their
''' parent ID.
''' </summary>
Public Class OwnerProspects

#Region "Constructor"
    Public Sub New()

    End Sub
#End Region

#Region "Properties"
    Public Property OwnerProspectID As Integer
    Public Property Name As String
    Public Property DisplayName As String
    Public Property OwnerProspectStatus As String

#End Region

#Region "Methods"
    Public Async Function AddOwnerProspectHistoryNotes(ByVal BlobService As Alvinex.Core.BlobStorage.IBlobService, ByVal RestURL As String, ByVal APIToken As String,
                                                       ByVal historyNoteAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
        ' A Nothing list makes the null-conditional yield Nothing, which If treats as False, so
        ' null and empty input both return an empty list.
        If historyNoteAttachments?.Any() Then
            Dim attachResults As New List(Of HistoryAttachmentResult)
            ' One notes request is made per ParentID group. For ParentID 42 the path is
            ' "/OwnerProspects/42/HistoryNotes?embeds=...", and each group's results are appended
            ' to one shared list.
            Await historyNoteAttachments.GroupBy(Function(note) note.ParentID).ForEachAsyncForVbNet(5, Async Function(group)
                                                                                                          Dim apiPath As String = $"/OwnerProspects/{group.Key}/HistoryNotes?embeds=HistoryAttachments,HistoryAttachments.File"
                                                                                                          attachResults.AddRange(Await New RentManagerAttachNotesToHistory(BlobService, RestURL, APIToken, apiPath, group).AddNotesToHistory)
                                                                                                      End Function)

            Return attachResults
        End If

        Return New List(Of HistoryAttachmentResult)
    End Function

#End Region


End Class
