''' <summary>
''' Plain data record linking a workflow stage by ID to its workflow and to a letter template, with
''' their display names.
''' </summary>
Public Class EvictionWorkflowStage
    Public Property EvictionWorkflowStageID As Integer
    Public Property EvictionWorkflowID As Integer
    Public Property Name As String
    Public Property LetterTemplateID As Integer
    Public Property LetterTemplateName As String
End Class
