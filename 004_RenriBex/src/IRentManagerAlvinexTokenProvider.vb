''' <summary>
''' Supplies a token as a read-only string that callers cannot set.
''' </summary>
Public Interface IRentManagerAlvinexTokenProvider
    ReadOnly Property TokenInstance() As String
End Interface
