''' <summary>
''' Capitalizes the first letter of each space-separated word after trimming; runs of spaces
''' collapse, so " ab  cD " gives "Ab CD", and null or empty gives an empty string.
''' </summary>
Public Module StringExtensions

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToUpperEveryWord(ByVal s As String) As String

        If String.IsNullOrEmpty(s) Then
            Return String.Empty
        Else

            s = s.Trim

            Dim words() As String = s.Split(" ")
            Dim result As String = ""

            For Each w As String In words
                If w.Trim <> String.Empty Then
                    result += Char.ToUpper(w(0)) & w.Substring(1) & " "
                End If
            Next

            Return result.Trim

        End If

    End Function

End Module
