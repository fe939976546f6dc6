''' <summary>
''' Returns an empty response object without doing any other work.
''' </summary>
Public Class Privilege

    Public Function AddPrivilege() As PFDataResponse
        Dim PFDataReturn As New PFDataResponse
        Return PFDataReturn
    End Function

End Class
