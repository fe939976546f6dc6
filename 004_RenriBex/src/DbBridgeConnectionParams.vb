''' <summary>
''' Carries what DbBridgeHelper needs to reach a bridge: its URL, a client ID, an API token and the
''' path to call. DataProvider hands an instance on whenever no connection string is given. Urn
''' defaults to "data/run", so callers set it only to reach a different path.
''' </summary>
Public Class DbBridgeConnectionParams

    Private _BridgeURL As String
    Public Property BridgeURL() As String
        Get
            Return _BridgeURL
        End Get
        Set(ByVal value As String)
            _BridgeURL = value
        End Set
    End Property

    Private _ClientID As Integer
    Public Property ClientID() As Integer
        Get
            Return _ClientID
        End Get
        Set(ByVal value As Integer)
            _ClientID = value
        End Set
    End Property

    Private _APIToken As String
    Public Property APIToken() As String
        Get
            Return _APIToken
        End Get
        Set(ByVal value As String)
            _APIToken = value
        End Set
    End Property

    Private _Urn As String = "data/run"
    Public Property Urn() As String
        Get
            Return _Urn
        End Get
        Set(ByVal value As String)
            _Urn = value
        End Set
    End Property
End Class
