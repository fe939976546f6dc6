' Loads one client's address details from the DataTable that Client.GetClient returns and caches
' them in the Client property. The constructor stores the connection string and client ID that
' InitializeClient uses later.
Imports Alvinex.Core
Imports Alvinex.Core.Models.SendMail

Public Class ClientInfoHelper
    Sub New(connectionString As String, clientID As Integer)
        _connectionString = connectionString
        _clientID = clientID
    End Sub

    Private _connectionString As String
    Private _clientID As Integer
    Public Property Client As ClientInfo

    Public Function InitializeClient() As ClientInfo
        Dim objClient As New Client()
        Dim clientDB As DataTable = objClient.GetClient(_connectionString, _clientID)
        ' Client is replaced only when exactly one row comes back. Zero or several rows leave it
        ' unchanged, so a first call then returns Nothing.
        If clientDB.Rows.Count = 1 Then
            ' Each column goes through ToString, so a DBNull column becomes an empty string rather
            ' than Nothing.
            Client = New ClientInfo() With {
                .City = clientDB.Rows(0)("City").ToString(),
                .ClientID = _clientID,
                .CompanyName = clientDB.Rows(0)("CompanyName").ToString(),
                .Street1 = clientDB.Rows(0)("Street1").ToString(),
                .Street2 = clientDB.Rows(0)("Street2").ToString(),
                .StateCode = clientDB.Rows(0)("StateCode").ToString(),
                .PostalCode = clientDB.Rows(0)("PostalCode").ToString()
            }
        End If
        Return Client
    End Function
End Class
