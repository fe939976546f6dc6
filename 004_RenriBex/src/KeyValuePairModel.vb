''' <summary>
''' Holds one string key and one string value, both Nothing until set.
''' </summary>
Public Class KeyValuePairModel

    Public Property Key As String

    Public Property Value As String

    Public Sub New()

    End Sub


End Class
