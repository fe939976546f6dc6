' Reply to a bridge request: success flag, error text and encrypted payload, stamped in UTC when
' created.
Imports Newtonsoft.Json

Public Class DbBridgeResponse
    Public Property Timestamp As DateTime = DateTime.UtcNow

    Public Property Success As Boolean

    Public Property ErrorMessage As String

    Public Property EncryptedData As String
End Class
