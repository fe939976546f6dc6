''' <summary>
''' Plain data holder for one checklist entry: its text, owning record key, and assigned user.
''' </summary>
Public Class ServiceIssueCheckListItem
    Public Property CheckListItemID As Integer
    Public Property Description As String

    Public Property EntityKeyID As Integer 'ServiceIssueID

    Public Property AssignedToUserID As Integer
End Class
