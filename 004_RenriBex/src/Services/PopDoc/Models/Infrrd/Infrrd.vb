' Plain data shapes for a two-stage document exchange, with no logic of their own. SendDoc holds
' the reply to a send request, split into acknowledged and failed document lists. WebhookPayload
' holds per-document results delivered later. ResumeStep carries state between the stages: the
' received payload class extends the pending one, so a resumed step keeps the earlier storage
' paths and send reply alongside the webhook data.
Imports Newtonsoft.Json

Namespace Services.PopDoc.Models.Infrrd

    Namespace SendDoc
        Public Class InfrrdDocumentInfo
            Public Property FileName As String
            ''' <summary>
            ''' Size is held as text, so any numeric use has to parse it first.
            ''' </summary>
            Public Property Size As String
            Public Property DocumentId As String
        End Class

        Public Class InfrrdResponse
            Public Property RequestID As String
            Public Property Message As String
            Public Property Code As String
            ''' <summary>
            ''' No JSON attributes are applied, so Newtonsoft binds keys by property name, and a
            ''' list absent from the reply stays Nothing rather than empty.
            ''' </summary>
            Public Property AcknowledgedDocuments As IList(Of InfrrdDocumentInfo)
            Public Property FailedDocuments As IList(Of InfrrdDocumentInfo)
        End Class
    End Namespace

    Namespace WebhookPayload
        Public Class DocTypeHierarchy
            Property UserModelId As String
            Property ClassificationName As String
            Property Value As String
            ''' <summary>
            ''' Confidence sits beside the classification name and value, so each hierarchy level
            ''' carries its own score.
            ''' </summary>
            Property Confidence As Double
        End Class

        Public Class Document
            Property Id As String
            Property Name As String
            Property FileType As String
            Property Status As String
            Property SubStatus As String
            Property DocType As String
            Property SplitLevel As String
            Property ParentDocumentId As String
            Property StartPage As Integer
            Property EndPage As Integer
            Property PageProbabilities As List(Of Double)
            Property DocTypeHierarchy As List(Of DocTypeHierarchy)
            Property Fields As List(Of Field)
            Property Pages As List(Of Page)
            ''' <summary>
            ''' Dates and the corrected-field count stay strings exactly as received; nothing here
            ''' parses them.
            ''' </summary>
            Property DocumentExtractionStartDate As String
            Property DocumentReceivedDate As String
            Property CorrectionStartTime As String
            Property CorrectionEndTime As String
            Property NumberOfFieldsCorrected As String
            Property SourceDocumentUrl As String
            Property OptionalParams As OptionalParams
        End Class
    End Namespace

    Namespace ResumeStep
        Public Class ResponsePendingPayload
            Public Property IsSuccess As Boolean

            Public Property FileStorageDirectoryPath As String

            Public Property OutputFileFullPath As String

            ''' <summary>
            ''' This keeps the original send reply so a later stage can match acknowledged document
            ''' ids.
            ''' </summary>
            Public Property InfrrdResponse As SendDoc.InfrrdResponse
        End Class

        ''' <summary>
        ''' Inheriting means a received payload still carries IsSuccess, both paths and the send
        ''' reply from the pending stage.
        ''' </summary>
        Public Class ResponseReceivedPayload
            Inherits ResponsePendingPayload
            Public Property IsReceived As Boolean

            Public Property InfrrdPayload As WebhookPayload.InfrrdPayload
        End Class
    End Namespace

End Namespace
