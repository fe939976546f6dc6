' Request that EncryptData serializes and DecryptDbBridgeRequestData checks against ClientID;
' Timestamp defaults to creation time in UTC.
Imports Newtonsoft.Json

Public Class DbBridgeRequest
    Public Property Timestamp As DateTime = DateTime.UtcNow

    Public Property ClientID As Integer

    Public Property ApiToken As String

    Public Property QueryType As QueryType

    Public Property Query As String
End Class
