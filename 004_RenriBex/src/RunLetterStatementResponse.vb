''' <summary>
''' Holds a run report's ID and name and its list of URL entries.
''' </summary>
Public Class RunLetterStatementResponse
    Public Property ReportID As Integer
    Public Property URLs As IList(Of RunLetterStatementURLs)
    Public Property ReportName As String

End Class
