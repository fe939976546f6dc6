Public Class StringHelper
    Public Const DefaultKeyValuePairDelimiter As String = ";"
    Public Const DefaultKeyValueDelimiter As String = "="

    ''' <summary>
    ''' Returns at the first equal element; an empty array gives False.
    ''' </summary>
    Public Function ElementExistsInArray(Array As String(), Element As String) As Boolean
        For Each el As String In Array
            If Element = el Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the value for the specified key. String.Empty is returned if the key was not found
    ''' in the supplied string. 
    ''' </summary>
    ''' <param name="FullString">Full string containing information</param>
    ''' <param name="Key">Key to locate</param>
    ''' <param name="KeyValuePairDelimiter">Delimiter used to Key Value Pairs. Default is specified by DefaultKeyValuePairDelimiter constant</param>
    ''' <param name="KeyValueDelimiter">Delimiter between the key and key value. Default is specified by DefaultKeyValueDelimiter constant</param>
    ''' <returns>If the key is found, the Value is returned (if any), if the key is not found, the String.Empty is returned</returns>
    Public Function GetValueForKey(FullString As String, Key As String, Optional KeyValuePairDelimiter As String = DefaultKeyValuePairDelimiter, Optional KeyValueDelimiter As String = DefaultKeyValueDelimiter) As String
        ' "a=1;b=2" with Key "b" gives "2". Only the first key-value delimiter in a pair splits
        ' it, so "a=1=2" gives "1=2" for "a".
        Dim KVPList As New Dictionary(Of String, String)
        Dim DelimitPos As Integer

        ' First, break it up between the data values - this is to key Value Pairs.
        Dim KeyHalves() As String = FullString.Split(KeyValuePairDelimiter)

        ' Next, when splitting up each KVP, look for the location of the supplied delimiter.
        ' Everything before it is the key. Everything after it is the value. Store the values
        ' in a dictionary for easy retrieval.
        For Each KeyHalf In KeyHalves
            ' A segment with no delimiter, or with it at position 0, makes the whole call return
            ' String.Empty even if the key appears elsewhere. That includes the empty segment left
            ' by a trailing pair delimiter.
            DelimitPos = KeyHalf.IndexOf(KeyValueDelimiter)

            ' If a delimiter was specified, get the half before, and after, and store them.
            If DelimitPos > 0 Then
                ' A repeated key makes Add throw.
                KVPList.Add(KeyHalf.Substring(0, DelimitPos), KeyHalf.Substring(DelimitPos + 1))
            Else
                ' Should not have come here if there was no Key value pair separated by the
                ' delimiter - means this is not a properly formatted string - at least that
                ' particular bit does not have a parameter / value pair. Return an empty string
                Return String.Empty
            End If
        Next

        ' Once all parameters and values are stored in the dictionary, we can search it for the
        ' specified value 
        If KVPList.ContainsKey(Key) Then
            Return KVPList(Key)
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' {a:1, b:2} gives "a=1;b=2"; an empty dictionary gives String.Empty. Nothing is escaped, so
    ''' keys or values that contain a delimiter do not read back correctly through GetValueForKey.
    ''' </summary>
    Public Function GetStringForKeyValuePairs(KVPPairs As Dictionary(Of String, String), Optional KeyValuePairDelimiter As String = DefaultKeyValuePairDelimiter, Optional KeyValueDelimiter As String = DefaultKeyValueDelimiter) As String
        Dim ReturnString As String = String.Empty

        For Each KeyValuePair In KVPPairs
            ReturnString += KeyValuePair.Key + KeyValueDelimiter + KeyValuePair.Value + KeyValuePairDelimiter
        Next

        If ReturnString.Length > 0 Then
            ' TrimEnd uses only the first character of the delimiter and strips every trailing
            ' copy of it, so a last value ending in that character loses it.
            ReturnString = ReturnString.TrimEnd(CChar(KeyValuePairDelimiter))
        End If

        Return ReturnString
    End Function

End Class
