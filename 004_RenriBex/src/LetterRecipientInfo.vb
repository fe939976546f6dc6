''' <summary>
''' Holds the tracking state for a letter recipient: the current stage, whether its communication
''' was sent, its template and letter name, and an alternate entity.
''' </summary>
Public Class LetterRecipientInfo
    Public Property RecipientId As Integer?
    Public Property CurrentStageID As Integer? = Nothing
    Public Property CurrentStageIsCommunicationSent As Boolean = False
    Public Property CurrentStageLetterName As String
    Public Property CurrentStageTemplateID As Integer? = Nothing
    Public Property AlternateEntityID As Integer? = Nothing
    Public Sub New()
    End Sub
    ''' <summary>
    ''' This constructor sets every property except RecipientId, which stays Nothing. The template
    ''' ID comes before the letter name here, unlike the property order.
    ''' </summary>
    Public Sub New(currentStageID As Integer?, currentStageIsCommunicationSent As Boolean, currentStageTemplateID As Integer?, currentStageLetterName As String, alternateEntityID As Integer?)
        Me.CurrentStageID = currentStageID
        Me.CurrentStageIsCommunicationSent = currentStageIsCommunicationSent
        Me.CurrentStageTemplateID = currentStageTemplateID
        Me.CurrentStageLetterName = currentStageLetterName
        Me.AlternateEntityID = alternateEntityID
    End Sub
End Class
