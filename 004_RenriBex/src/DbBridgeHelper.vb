Imports Newtonsoft.Json

Public Class DbBridgeHelper
    Public Function GetDataTable(ByVal BridgeParams As DbBridgeConnectionParams, ByVal strSQL As String) As DataTable
        Dim dt As DataTable = Nothing
        'check for the case of another client of DbBridge, but we dont need to check that
        Dim request As New DbBridgeRequest
        request.ClientID = BridgeParams.ClientID
        request.ApiToken = BridgeParams.APIToken

        request.Query = strSQL
        request.QueryType = QueryType.GetDataTable

        Dim response As DbBridgeResponse = GetDataFromBridgePost(BridgeParams.BridgeURL, BridgeParams.Urn, request)

        If response IsNot Nothing AndAlso response.Success Then
            dt = DbBridgeSymmetricEncryption.DecryptDataTable(response.EncryptedData, CInt(BridgeParams.ClientID))
        End If

        Return dt
    End Function
    Public Function ExecuteSQLStatement(ByVal BridgeParams As DbBridgeConnectionParams, ByVal strSQL As String) As Integer

        'check for the case of another client of DbBridge, but we dont need to check that
        Dim request As New DbBridgeRequest
        request.ClientID = BridgeParams.ClientID
        request.ApiToken = BridgeParams.APIToken

        request.Query = strSQL
        request.QueryType = QueryType.ExecuteSql


        Dim response As DbBridgeResponse = GetDataFromBridgePost(BridgeParams.BridgeURL, BridgeParams.Urn, request)
        'if success is returned to us, return 0
        If response IsNot Nothing AndAlso response.Success Then

            Return 0
        Else

            Return -1
        End If
    End Function

    Private Function GetDataFromBridge(ByVal BridgeUrl As String, ByVal urnTemplate As String, ByVal request As DbBridgeRequest) As DbBridgeResponse
        Dim clientKey = Convert.ToBase64String(DbBridgeSymmetricEncryption.EncryptData(DbBridgeSymmetricEncryption.GetClientKey(request.ClientID)))
        Dim req = Uri.EscapeDataString(Convert.ToBase64String(DbBridgeSymmetricEncryption.EncryptData(request, request.ClientID)))
        Dim data As String = Nothing
        Dim response As Net.HttpWebResponse = Nothing

        Dim baseUri As New Uri(BridgeUrl)

        Dim bridgewebrequest As Net.HttpWebRequest = Net.WebRequest.Create(New Uri(baseUri, String.Format(urnTemplate, req)))
        'Add a cache policy that forces a lookup against the website.
        Dim noCachePolicy As New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)

        bridgewebrequest.Headers.Add("ClientKey", clientKey)
        bridgewebrequest.Method = "GET"
        bridgewebrequest.CachePolicy = noCachePolicy
        'process web calls
        'handle errors that result in exceptions
        Try
            response = bridgewebrequest.GetResponse
        Catch ex As Net.WebException
            'this may actually be an errornous http response with html or text body
            response = ex.Response
        End Try

        If Not IsNothing(response) Then
            Dim dataStream As System.IO.Stream = response.GetResponseStream()
            Dim reader As New System.IO.StreamReader(dataStream)
            Dim dataString As String = reader.ReadToEnd()
            dataStream.Close()
            reader.Close()

            data = dataString
            response.Close()
        End If

        If Not String.IsNullOrEmpty(data) Then
            Dim dbbridgeresponse = JsonConvert.DeserializeObject(Of DbBridgeResponse)(data)

            Return dbbridgeresponse
        End If
        Return Nothing
    End Function

    Private Function GetDataFromBridgePost(ByVal bridgeUrl As String, ByVal urn As String, ByVal request As DbBridgeRequest) As DbBridgeResponse
        Dim clientKey = Convert.ToBase64String(DbBridgeSymmetricEncryption.EncryptData(DbBridgeSymmetricEncryption.GetClientKey(request.ClientID)))
        Dim req = Uri.EscapeDataString(Convert.ToBase64String(DbBridgeSymmetricEncryption.EncryptData(request, request.ClientID)))
        Dim data As String = Nothing
        Dim response As Net.HttpWebResponse = Nothing

        Dim bridgeUri As Uri

        Dim baseUri As New Uri(bridgeUrl)

        bridgeUri = New Uri(baseUri, urn)

        Dim postData As String = "{""CipherRequest"": """ & req & """}"
        Dim byteArray As Byte() = System.Text.Encoding.ASCII.GetBytes(postData)

        Dim bridgewebrequest As Net.HttpWebRequest = Net.WebRequest.Create(bridgeUri)
        'Add a cache policy that forces a lookup against the website.
        Dim noCachePolicy As New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)

        bridgewebrequest.ContentType = "application/json"
        bridgewebrequest.ContentLength = byteArray.Length

        bridgewebrequest.Headers.Add("ClientKey", clientKey)
        bridgewebrequest.Method = "POST"
        bridgewebrequest.CachePolicy = noCachePolicy

        'process web calls
        'handle errors that result in exceptions
        Try
            'get the datastream for the post request
            Using dataStream As System.IO.Stream = bridgewebrequest.GetRequestStream()
                'send the request data as bytes
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using
            response = bridgewebrequest.GetResponse
        Catch ex As Net.WebException
            'this may actually be an errornous http response with html or text body
            response = ex.Response
        End Try

        'If it was successfull then grab the data from the stream
        If Not IsNothing(response) AndAlso response.StatusCode = Net.HttpStatusCode.OK Then
            Dim dataStream As System.IO.Stream = response.GetResponseStream()
            Dim reader As New System.IO.StreamReader(dataStream)
            Dim dataString As String = reader.ReadToEnd()
            dataStream.Close()
            reader.Close()

            If Not String.IsNullOrWhiteSpace(dataString) Then
                'we have to strip the quotes
                data = dataString.Trim(ControlChars.Quote)
            End If

            response.Close()
        End If

        If Not String.IsNullOrEmpty(data) Then
            Dim dbbridgeresponse = JsonConvert.DeserializeObject(Of DbBridgeResponse)(data)

            Return dbbridgeresponse
        End If

        Return Nothing
    End Function

End Class
