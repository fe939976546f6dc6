''' <summary>
''' Adds a MergeWith extension that copies right's entries into left in place: with fullMerge every
''' right key is written, so new keys are added; otherwise only keys already in left get right's
''' value, so left never grows.
''' </summary>
Module IDictionaryExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Sub MergeWith(Of TKey, TValue)(ByRef left As IDictionary(Of TKey, TValue), right As IDictionary(Of TKey, TValue), Optional fullMerge As Boolean = False)
        If fullMerge Then
            For Each pair In right
                left(pair.Key) = pair.Value
            Next
        Else
            For Each pair In right
                If left.ContainsKey(pair.Key) Then
                    left(pair.Key) = pair.Value
                End If
            Next
        End If

    End Sub
End Module
