' Plain data holder for an error returned by the remote API, exposing its id, status code and
' description as freely settable properties with no checking.
Imports System.Net.WebUtility

Public Class C2MAPIError

    Private _id As Integer
    Private _status As Integer
    Private _description As String
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property status() As Integer
        Get
            Return _status
        End Get
        Set(ByVal Value As Integer)
            _status = Value
        End Set
    End Property
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

End Class
