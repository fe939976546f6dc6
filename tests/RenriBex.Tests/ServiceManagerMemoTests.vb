Public Class ServiceManagerMemoTests

    ' The issue number follows the first "#"; -1 no "#", -2 "#" at the end, -3 no digit after it.
    <Theory>
    <InlineData("Paid #1234 plumbing", 1234)>
    <InlineData("#12a", 12)>
    <InlineData("Invoice 77", -1)>
    <InlineData("Issue #", -2)>
    <InlineData("#abc #55", -3)>
    Public Sub ExtractServiceIssueFromMemo(memo As String, expected As Integer)
        Assert.Equal(expected, New ServiceManager().ExtractServiceIssueFromMemo(memo))
    End Sub

End Class
