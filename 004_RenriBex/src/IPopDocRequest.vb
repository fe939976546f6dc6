' Request giving the caller's domain and user email and a list of file Guids.
Imports System.ComponentModel.DataAnnotations
Public Interface IPopDocRequest
    Property RequestDomain() As String
    Property RequestUserEmail() As String
    Property Files() As IList(Of Guid)
End Interface
