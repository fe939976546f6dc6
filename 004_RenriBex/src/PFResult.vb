''' <summary>
''' Result types carrying a success flag and message. Generic subclasses add a typed value, then
''' typed extra info.
''' </summary>
Public Class PFResult
    Public Property IsSuccess As Boolean
    Public Property Message As String
End Class

Public Class PFResult(Of TValue)
    Inherits PFResult
    Public Property Value As TValue
End Class

Public Class PFResult(Of TValue, KExtraInfo)
    Inherits PFResult(Of TValue)
    Public Property ExtraInfo As KExtraInfo
End Class
