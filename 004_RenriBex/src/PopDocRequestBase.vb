''' <summary>
''' Request data exposed through IPopDocRequest: the requesting domain, the requester's email and a
''' list of file GUIDs.
''' </summary>
Public Class PopDocRequestBase
    Implements IPopDocRequest

    Public Property RequestDomain As String Implements IPopDocRequest.RequestDomain
    Public Property RequestUserEmail As String Implements IPopDocRequest.RequestUserEmail
    Public Property Files As IList(Of Guid) Implements IPopDocRequest.Files

End Class
