''' <summary>
''' Return address fields; a single Street sits beside Street1 and Street2, and each can be set on
''' its own.
''' </summary>
Public Interface IReturnAddress

    Property Name() As String
    Property Street() As String
    Property Street1() As String
    Property Street2() As String
    Property City() As String
    Property State() As String
    Property Zip() As String

End Interface
