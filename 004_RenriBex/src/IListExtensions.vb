' Calls the given action with each element and the one after it, passing Nothing as the last
' element's successor.
Imports System.Runtime.CompilerServices

Public Module IListExtensions
  <Extension()>
  Sub ForEachNext(Of T)(ByVal collection As IEnumerable(Of T), func As Action(Of T, T))
    Dim itemCount As Integer = collection.Count - 1
    For index As Integer = 0 To itemCount
      func(collection(index), If(collection.Count <= index + 1, Nothing, collection(index + 1)))
    Next
  End Sub
End Module
