' Sends HTTP requests to a REST service whose paths sit under a fixed prefix added to the caller's
' base URL, and wraps each result as an RMAPIResponse with the status code and body text. The
' operations are GET, POST of an XML body, POST of URL-encoded parameters, and multipart upload of
' a file from disk or from blob storage, mostly in both blocking and async forms. The disk upload
' and the blob upload both feed one private stream-writing method. A separate method downloads a
' response body into a local file and reports through a PFDataResponse. For most methods, an HTTP
' error status is taken from the WebException's response rather than thrown, so callers must check
' HttpStatus. The constructor changes process-wide networking settings, so creating an instance
' affects other web requests in the same process.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Net.Cache
Imports System.Threading
Imports Alvinex.Core.BlobStorage
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports RestSharp

''' <summary>
''' Holds no instance fields, only constants, so every method builds its own request and a single
''' instance can serve repeated calls.
''' </summary>
Public Class Click2MailAPIHelper
#Region "Declarations"
    'Click2Mail REST Settings
    Private Const RequestXMLContentType As String = "application/xml"
    ''' <summary>
    ''' Sent as the Accept header by the XML methods, while the request constant is sent as
    ''' Content-Type.
    ''' </summary>
    Private Const ResponseXMLContentType As String = "application/xml"
    ''' <summary>
    ''' Inserted between RestURL and Query in every URL this class builds; e.g. RestURL "B" and
    ''' Query "/jobs" give "B/molpro/jobs", so Query should start with a slash.
    ''' </summary>
    Private Const QueryPrefix As String = "/molpro"
    ''' <summary>
    ''' The header value is always "Basic " followed by AuthInfo unchanged, so the caller supplies
    ''' the credential already encoded.
    ''' </summary>
    Public Const AuthInfoHeaderName As String = "Authorization"
    'Click2Mail REST Operations
    Private Const GetMethod As String = "GET"
    Private Const PostMethod As String = "POST"
    Private Const DeleteMethod As String = "DELETE"
    ''' <summary>
    ''' Public separators and key names for a semicolon-separated key=value string such as
    ''' "Project=1;Document=2;Recipient=3".
    ''' </summary>
    Public Const KVPKeyValuePairDelimiter As String = ";"
    Public Const KVPKeyValueDelimiter As String = "="
    Public Const KVPKeyProjectName As String = "Project"
    Public Const KVPKeyDocumentName As String = "Document"
    Public Const KVPKeyRecipientName As String = "Recipient"
#End Region

    ''' <summary>
    ''' The settings made here are global to the process, so they hold for every later request,
    ''' including those from other classes.
    ''' </summary>
    Public Sub New()
        ' With no default proxy, requests that take WebRequest.DefaultWebProxy connect directly;
        ' the async GET copies this value onto its request explicitly.
        WebRequest.DefaultWebProxy = Nothing

        ' Handle SSL and TLS negotiation
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateRemoteCertificate
        ' Lets POST bodies go out at once instead of waiting for an interim 100-Continue reply
        ' from the server.
        System.Net.ServicePointManager.Expect100Continue = False
        System.Net.ServicePointManager.CheckCertificateRevocationList = False
        WebRequest.DefaultWebProxy = Nothing

    End Sub

    ''' <summary>
    ''' Accepts a certificate only when the platform's own checks found no problem; a name mismatch
    ''' or an untrusted chain gives False, and the connection fails.
    ''' </summary>
    Public Shared Function ValidateRemoteCertificate(sender As Object, certificate As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, policyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return policyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Issues a GET for RestURL + prefix + Query and returns the status and full body text.
    ''' Non-WebException failures propagate to the caller.
    ''' </summary>
    Public Function GetClick2MailData(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String) As RMAPIResponse
        Dim objResponse As HttpWebResponse = Nothing
        Dim strResponse As String

        Dim popResponse As New RMAPIResponse

        Dim objRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(String.Concat(RestURL, QueryPrefix, Query)), System.Net.HttpWebRequest)
        ' NoCacheNoStore makes every call reach the server and keeps no local copy of the reply.
        Dim noCachePolicy As New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)

        objRequest.Method = GetMethod
        objRequest.ContentType = RequestXMLContentType
        objRequest.Accept = ResponseXMLContentType

        ' Add the authorization information to the header collection
        objRequest.Headers.Add(AuthInfoHeaderName, String.Concat("Basic ", AuthInfo))
        objRequest.CachePolicy = noCachePolicy

        Try
            ' GetResponse throws WebException for 4xx and 5xx statuses; the Catch keeps the
            ' attached response so its status and body are still returned.
            objResponse = objRequest.GetResponse
        Catch ex As WebException
            ' ex.Response is Nothing when no HTTP reply arrived at all, for example on a
            ' name-resolution failure or timeout; the If below handles that case.
            objResponse = CType(ex.Response, HttpWebResponse)
        End Try

        If Not IsNothing(objResponse) Then
            Dim objResponseStream As Stream = objResponse.GetResponseStream
            Dim objStreamReader As StreamReader = New StreamReader(objResponseStream)

            strResponse = objStreamReader.ReadToEnd
            objResponseStream.Close()
            objStreamReader.Close()

            ' Read before Close so the status is captured while the response is still open.
            popResponse.HttpStatus = objResponse.StatusCode

            objResponse.Close()
        Else
            ' With no response, ReturnData is empty and HttpStatus keeps the RMAPIResponse
            ' default.
            strResponse = String.Empty
        End If

        popResponse.ReturnData = strResponse

        objRequest = Nothing

        Return popResponse
    End Function


    ''' <summary>
    ''' Sends PostData as a UTF-8 XML body and returns the status and body text.
    ''' </summary>
    Public Function PostClick2MailData(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String, ByVal PostData As String) As RMAPIResponse
        Dim objResponse As HttpWebResponse = Nothing
        Dim strResponse As String

        Dim popResponse As New RMAPIResponse

        Dim objRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(String.Concat(RestURL, QueryPrefix, Query)), System.Net.HttpWebRequest)
        Dim noCachePolicy As New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)

        objRequest.Method = PostMethod
        objRequest.ContentType = RequestXMLContentType
        objRequest.Accept = ResponseXMLContentType

        ' Add the authorization information to the header collection
        objRequest.Headers.Add(AuthInfoHeaderName, String.Concat("Basic ", AuthInfo))

        ' Convert the post data to a array of bytes according to the UTF-8 encoding
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PostData)

        objRequest.CachePolicy = noCachePolicy
        ' ContentLength must be the byte count, not the character count, and must be set before
        ' GetRequestStream; e.g. "é" is one character but two UTF-8 bytes.
        objRequest.ContentLength = byteArray.Length
        'Push the input XML doc out the output stream
        Dim objStream As Stream = objRequest.GetRequestStream
        ' Write the post data to the request stream
        objStream.Write(byteArray, 0, byteArray.Length)
        ' The body has to be written and the stream closed before GetResponse is called.
        ' GetRequestStream is outside the Try, so connection failures there reach the caller as
        ' exceptions.
        objStream.Close()

        Try
            objResponse = objRequest.GetResponse
        Catch ex As WebException
            objResponse = CType(ex.Response, HttpWebResponse)
        End Try

        If Not IsNothing(objResponse) Then
            Dim objResponseStream As Stream = objResponse.GetResponseStream
            Dim objStreamReader As StreamReader = New StreamReader(objResponseStream)

            strResponse = objStreamReader.ReadToEnd
            objResponseStream.Close()
            objStreamReader.Close()
        Else
            strResponse = String.Empty
        End If

        popResponse.HttpStatus = objResponse.StatusCode
        popResponse.ReturnData = strResponse

        objResponse.Close()

        objRequest = Nothing

        Return popResponse
    End Function

    ''' <summary>
    ''' Sends the parameters as a URL query string on a POST that has no body, Content-Type or
    ''' Accept header.
    ''' </summary>
    Public Function PostClick2MailFormData(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String, ByVal PostDataAsParameters As Specialized.NameValueCollection) As RMAPIResponse
        Dim objResponse As HttpWebResponse = Nothing
        Dim strResponse As String

        Dim popResponse As New RMAPIResponse

        ' POST the data formatted as OUTBOUND variables 
        Dim Values As New StringBuilder
        ' Each distinct key appears once; a key added twice yields its values joined by a comma,
        ' e.g. "1,2", which is then encoded as "1%2C2".
        For Each key As String In PostDataAsParameters.Keys
            ' Keep a runnign total to append to the action URL
            ' such that the values are passed by both APPEND the command with ? AND ALSO POST the data
            Values.AppendFormat("{0}={1}&", WebUtility.UrlEncode(key), WebUtility.UrlEncode(PostDataAsParameters.Item(key)))
        Next
        ' With no parameters, postData stays empty, so no "?" is added to the URL.
        Dim postData As String = String.Empty
        If Values.Length > 0 Then
            ' Drops the trailing "&" from the last pair, giving "?a=x+y&b=1".
            Values.Length -= 1
            postData = "?" & Values.ToString()
        End If

        Dim objRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(String.Concat(RestURL, QueryPrefix, Query, postData)), System.Net.HttpWebRequest)

        objRequest.Method = PostMethod

        ' Add the authorization information to the header collection
        objRequest.Headers.Add(AuthInfoHeaderName, String.Concat("Basic ", AuthInfo))

        Try
            objResponse = objRequest.GetResponse
        Catch ex As WebException
            objResponse = CType(ex.Response, HttpWebResponse)
        End Try

        If Not IsNothing(objResponse) Then
            popResponse.HttpStatus = objResponse.StatusCode

            ' Status is already stored, so a failure while reading the body only replaces the body
            ' text with the exception message.
            Try
                Dim objResponseStream As Stream = objResponse.GetResponseStream
                Dim objStreamReader As StreamReader = New StreamReader(objResponseStream)

                strResponse = objStreamReader.ReadToEnd
                objResponseStream.Close()
                objStreamReader.Close()
            Catch ex As Exception
                strResponse = ex.Message
            End Try

            objResponse.Close()
        Else
            strResponse = String.Empty
        End If

        popResponse.ReturnData = strResponse


        objRequest = Nothing

        Return popResponse
    End Function

    ''' <summary>
    ''' Sends a request using the POST verb with XML headers and no body, then returns the status
    ''' and body in the same way as GetClick2MailData.
    ''' </summary>
    Public Function DeleteClick2MailData(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String) As RMAPIResponse
        Dim objResponse As HttpWebResponse = Nothing
        Dim strResponse As String

        Dim popResponse As New RMAPIResponse

        Dim objRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(String.Concat(RestURL, QueryPrefix, Query)), System.Net.HttpWebRequest)
        Dim noCachePolicy As New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)

        objRequest.Method = PostMethod
        objRequest.ContentType = RequestXMLContentType
        objRequest.Accept = ResponseXMLContentType

        ' Add the authorization information to the header collection
        objRequest.Headers.Add(AuthInfoHeaderName, String.Concat("Basic ", AuthInfo))
        objRequest.CachePolicy = noCachePolicy

        Try
            objResponse = objRequest.GetResponse
        Catch ex As WebException
            objResponse = CType(ex.Response, HttpWebResponse)
        End Try

        If Not IsNothing(objResponse) Then
            Dim objResponseStream As Stream = objResponse.GetResponseStream
            Dim objStreamReader As StreamReader = New StreamReader(objResponseStream)

            strResponse = objStreamReader.ReadToEnd
            objResponseStream.Close()
            objStreamReader.Close()
        Else
            strResponse = String.Empty
        End If
        popResponse.HttpStatus = objResponse.StatusCode
        popResponse.ReturnData = strResponse

        objResponse.Close()

        objRequest = Nothing

        Return popResponse
    End Function


    ''' <summary>
    ''' FileShare.Delete lets PostClick2MailStream delete the path while this handle is still open
    ''' when DeleteFileAfterUse is True; the Using closes the handle once the upload returns.
    ''' </summary>
    Public Function PostClick2MailFile(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String, ByVal LocalFilePath As String, ByVal FileParameters As Specialized.NameValueCollection, ByVal DeleteFileAfterUse As Boolean) As RMAPIResponse
        Dim popResponse As RMAPIResponse

        Using fstr As New FileStream(LocalFilePath, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Delete)
            popResponse = PostClick2MailStream(RestURL, AuthInfo, Query, fstr, LocalFilePath, FileParameters, DeleteFileAfterUse)
        End Using

        Return popResponse
    End Function


    ''' <summary>
    ''' Builds a multipart/form-data body by hand. Each parameter becomes a text part, then one part
    ''' named "file" carries the stream's bytes, and a closing delimiter ends the body. For {name:
    ''' "a"} the body is newLine--B newLine, part headers, blank line, a, then newLine--B newLine,
    ''' file headers, the bytes, and newLine--B--newLine.
    ''' </summary>
    Private Function PostClick2MailStream(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String, ByVal Stream As Stream, ByVal LocalFilePath As String, ByVal FileParameters As Specialized.NameValueCollection, ByVal DeleteFileAfterUse As Boolean) As RMAPIResponse
        Dim popResponse As New RMAPIResponse
        Dim responseText As String = String.Empty

        ' The boundary is the current tick count in hex, which makes it unlikely to occur inside
        ' the file bytes.
        Dim boundary As String = "---------------------------" + DateTime.Now.Ticks.ToString("x")
        Dim newLine As String = Environment.NewLine
        ' Each delimiter begins with a newline, which also ends the content of the previous part;
        ' the newline before the first delimiter is allowed as preamble.
        Dim boundaryBytes As Byte() = Text.Encoding.ASCII.GetBytes(newLine & "--" & boundary & newLine)
        Dim request As HttpWebRequest = CType(System.Net.HttpWebRequest.Create(RestURL & QueryPrefix & Query), HttpWebRequest)

        request.ContentType = String.Concat("multipart/form-data; boundary=", boundary)
        request.Method = "POST"
        request.KeepAlive = True

        request.Headers.Item(AuthInfoHeaderName) = String.Concat("Basic ", AuthInfo)

        ' No ContentLength is set, so HttpWebRequest's default write buffering holds the whole
        ' body, file included, before sending it.
        Using requestStream As Stream = request.GetRequestStream()
            Dim formDataTemplate As String = "Content-Disposition: form-data; name=""{0}""{1}Content-Type: text/plain; charset=UTF-8{1}{1}{2}"

            For Each key As String In FileParameters.Keys
                requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)
                Dim formItem = String.Format(formDataTemplate, key, newLine, FileParameters.Item(key))
                Dim formItemBytes As Byte() = Text.Encoding.UTF8.GetBytes(formItem)
                requestStream.Write(formItemBytes, 0, formItemBytes.Length)
            Next key

            requestStream.Write(boundaryBytes, 0, boundaryBytes.Length)

            ' Write the file data to the stream.
            Dim headerTemplate As String = String.Format("Content-Disposition: form-data; name=""{0}""; filename=""{1}""{2}Content-Type: {3}{2}Content-Transfer-Encoding: binary{2}{2}", "file", LocalFilePath, newLine, "application/pdf")
            Dim headerBytes As Byte() = Text.Encoding.UTF8.GetBytes(headerTemplate)

            requestStream.Write(headerBytes, 0, headerBytes.Length)

            ' A VB array bound is the last index, so this buffer has 4097 bytes and Read asks for
            ' up to 4097 at a time.
            Dim writeBuffer(4096) As Byte
            ' Reads from the stream's current position until Read returns 0; the stream is not
            ' rewound first.
            Dim bytesRead As Integer = Stream.Read(writeBuffer, 0, writeBuffer.Length)

            While bytesRead > 0
                requestStream.Write(writeBuffer, 0, bytesRead)
                bytesRead = Stream.Read(writeBuffer, 0, writeBuffer.Length)
            End While

            ' Write the form end boundary.
            Dim formEndBoundaryBytes As Byte() = Text.Encoding.ASCII.GetBytes(newLine & "--" & boundary & "--" & newLine)
            requestStream.Write(formEndBoundaryBytes, 0, formEndBoundaryBytes.Length)
        End Using

        Dim response As HttpWebResponse = Nothing
        ' Stays at its default of 0 if the WebException carries no response; any other exception
        ' type propagates and skips the file deletion below.
        Dim statusCode As System.Net.HttpStatusCode

        Try
            response = CType(request.GetResponse(), HttpWebResponse)
            Using responseStream As Stream = response.GetResponseStream()
                Using responseReader As StreamReader = New StreamReader(responseStream)
                    responseText = responseReader.ReadToEnd()
                End Using
            End Using

            statusCode = response.StatusCode
        Catch ex As WebException
            ' As in the other methods, an error status still yields a response whose body is read
            ' as the return text.
            response = CType(ex.Response, HttpWebResponse)

            If Not response Is Nothing Then
                Using responseReader As StreamReader = New StreamReader(response.GetResponseStream())
                    responseText = responseReader.ReadToEnd()
                End Using
                statusCode = response.StatusCode
                response.Close()
            End If

        Finally
            request = Nothing
        End Try

        ' Runs whether the server accepted or rejected the upload, once a response or WebException
        ' has been handled.
        If DeleteFileAfterUse Then
            File.Delete(LocalFilePath)
        End If

        popResponse.HttpStatus = statusCode
        popResponse.ReturnData = responseText

        Return popResponse
    End Function

    ''' <summary>
    ''' Downloads the body at RestURL + prefix + Query into LocalFilePath and returns a code
    ''' describing the outcome. The download is started asynchronously, but the method blocks until
    ''' the completion handler signals, so callers see a blocking call.
    ''' </summary>
    Public Function CreateLocalFileFromClick2MailGetRequest(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String, ByVal LocalFilePath As String, Optional ByRef OuterWebClient As WebClient = Nothing, Optional ByVal logger As ILogger = Nothing) As PFDataResponse
        Dim pret = New PFDataResponse
        ' Replaces a missing logger with a no-op one so the handler below can log without null
        ' checks.
        logger = If(logger, NullLogger.Instance)

        ' Using disposes whichever client is used, including one passed in through OuterWebClient,
        ' so a supplied client cannot be reused after this call.
        Using wc = If(OuterWebClient, New WebClient)
            Dim requestUrl = RestURL & QueryPrefix & Query
            ' Handle Asynch request async call with callback method which handles errors
            Try
                Dim signal = New ManualResetEvent(False)

                Dim cachePolicy As New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)

                wc.Headers.Add(HttpRequestHeader.ContentType, RequestXMLContentType)
                wc.Headers.Add(HttpRequestHeader.Authorization, "Basic " & AuthInfo)
                ' Asks for gzip; the received bytes are written to disk as they arrive, without
                ' decompression in this method.
                wc.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip")
                wc.CachePolicy = cachePolicy

                ' Exercise Asynch function then handle async callback until signal.set
                AddHandler wc.DownloadDataCompleted,
                        Sub(sender, eventArgs)
                            If eventArgs.Error IsNot Nothing Then
                                pret.ReturnCode = PFDataReturnCodes.C2MDownloadFileErroredOut
                                pret.ErrorMessage = $"Error downloading file from C2M URL [{requestUrl}] caused by {eventArgs.Error.Message}."
                                logger.LogError(eventArgs.Error, "Exception occurred; {0}", pret.ErrorMessage)
                            ElseIf eventArgs.Cancelled Then
                                pret.ReturnCode = PFDataReturnCodes.C2MDownloadFileCancelled
                                pret.ErrorMessage = $"Error downloading file from C2M URL [{requestUrl}] caused by download event returned as cancelled."
                                logger.LogError("Cancellation occurred; {0}", pret.ErrorMessage)
                            Else
                                Dim result = eventArgs.Result
                                ' An empty body counts as a failure: no file is written, and any
                                ' existing file at LocalFilePath is left as it was.
                                If result.Length = 0 Then
                                    pret.ReturnCode = PFDataReturnCodes.C2MDownloadFileEmpty
                                    pret.ErrorMessage = $"No file returned from C2M URL [{requestUrl}]."
                                    logger.LogError("Empty response occurred; {0}", pret.ErrorMessage)
                                Else
                                    ' FileMode.Create overwrites an existing file at the path.
                                    Using c2mFStream As New FileStream(LocalFilePath, FileMode.Create)
                                        c2mFStream.Write(result, 0, result.Length)
                                    End Using
                                    pret.ReturnCode = PFDataReturnCodes.Success
                                End If

                            End If
                            ' Reached on every branch so that WaitOne below is released.
                            signal.Set()
                        End Sub

                signal.Reset()
                ' Download failures arrive through eventArgs.Error in the handler, not as
                ' exceptions here.
                wc.DownloadDataAsync(New Uri(requestUrl))
                ' Blocks the calling thread until the handler has set pret and signalled.
                signal.WaitOne()
                ' File should be processed and disposed of by calling method
            Catch exc As System.Net.WebException
                logger.LogError("WebException occurred downloading file from C2M URL [{0}] caused by {1}", requestUrl, exc.Message)
                ' Stores the exception's HResult rather than a PFDataReturnCodes member.
                pret.ReturnCode = exc.HResult
                pret.ErrorMessage = exc.Message
                Dim objResponse As HttpWebResponse = CType(exc.Response, HttpWebResponse)
                If objResponse IsNot Nothing Then
                    pret.HttpStatus = objResponse.StatusCode
                End If
            End Try
        End Using
        Return pret

    End Function

    ''' <summary>
    ''' Uses RestSharp: the base URL and authentication come from the supplied RestClient, and only
    ''' the resource path is built here. For status 200 ReturnData is the body; for any other
    ''' status, including transport failures where StatusCode is 0, ReturnData ends up empty.
    ''' </summary>
    Public Async Function GetClick2MailDataAsync(ByVal RestURL As String, ByVal client As RestClient, ByVal Query As String) As Task(Of RMAPIResponse)
        Dim RestAPIResponse As New RMAPIResponse
        Dim sResponse As String = String.Empty
        Dim ResourceUri As String = QueryPrefix & Query
        Dim request = New RestRequest() With {
            .Resource = ResourceUri
        }

        request.AddHeader("Content-Type", "application/xml")
        request.AddHeader("Accept", "application/xml")

        Dim result As RestResponse = Await client.ExecuteAsync(request)

        If result.StatusCode <> HttpStatusCode.OK Then
            RestAPIResponse.ReturnData = result.ErrorMessage

        Else
            sResponse = result.Content
        End If

        RestAPIResponse.HttpStatus = result.StatusCode
        RestAPIResponse.ReturnData = sResponse

        Return RestAPIResponse

    End Function

    ''' <summary>
    ''' Same as GetClick2MailData, but awaits the response and sets several extra per-request and
    ''' per-host options.
    ''' </summary>
    Public Async Function GetClick2MailDataAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String) As Task(Of RMAPIResponse)
        Dim objResponse As HttpWebResponse = Nothing
        Dim strResponse As String
        Dim popResponse As New RMAPIResponse

        Dim objRequest As HttpWebRequest = CType(WebRequest.Create(String.Concat(RestURL, QueryPrefix, Query)), System.Net.HttpWebRequest)
        Dim noCachePolicy As New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)

        objRequest.Method = GetMethod
        objRequest.ContentType = RequestXMLContentType
        objRequest.Accept = ResponseXMLContentType

        ' Add the authorization information to the header collection
        objRequest.Headers.Add(AuthInfoHeaderName, String.Concat("Basic ", AuthInfo))
        objRequest.CachePolicy = noCachePolicy

        'Accessing the DProxy helps things work better. Don't remove it.
        objRequest.Proxy = WebRequest.DefaultWebProxy

        ' ServicePoint settings are shared by every request to the same host, so these two lines
        ' also affect later requests there.
        objRequest.ServicePoint.Expect100Continue = False
        objRequest.ServicePoint.UseNagleAlgorithm = False

        objRequest.AuthenticationLevel = System.Net.Security.AuthenticationLevel.None
        ' Has no effect on a GET, which writes no body.
        objRequest.AllowWriteStreamBuffering = False
        objRequest.ProtocolVersion = System.Net.HttpVersion.Version11

        Try
            objResponse = Await objRequest.GetResponseAsync
        Catch ex As WebException
            objResponse = CType(ex.Response, HttpWebResponse)
        End Try

        If Not IsNothing(objResponse) Then
            popResponse.HttpStatus = objResponse.StatusCode

            Using objResponseStream As Stream = objResponse.GetResponseStream
                Using objStreamReader As StreamReader = New StreamReader(objResponseStream)

                    ' ReadToEnd is blocking, so the thread is held while the body is read even in
                    ' this async method.
                    strResponse = objStreamReader.ReadToEnd
                    objResponseStream.Close()
                    objStreamReader.Close()

                End Using
            End Using

            objResponse.Close()
        Else
            strResponse = String.Empty
        End If

        popResponse.ReturnData = strResponse

        objRequest = Nothing

        Return popResponse
    End Function

    ''' <summary>
    ''' Only the response is awaited; the request stream is opened and written synchronously, as in
    ''' PostClick2MailData.
    ''' </summary>
    Public Async Function PostClick2MailDataAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String, ByVal PostData As String) As Task(Of RMAPIResponse)
        Dim objResponse As HttpWebResponse = Nothing
        Dim strResponse As String

        Dim popResponse As New RMAPIResponse

        Dim objRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(String.Concat(RestURL, QueryPrefix, Query)), System.Net.HttpWebRequest)
        Dim noCachePolicy As New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.NoCacheNoStore)

        objRequest.Method = PostMethod
        objRequest.ContentType = RequestXMLContentType
        objRequest.Accept = ResponseXMLContentType

        ' Add the authorization information to the header collection
        objRequest.Headers.Add(AuthInfoHeaderName, String.Concat("Basic ", AuthInfo))

        ' Convert the post data to a array of bytes according to the UTF-8 encoding
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(PostData)

        objRequest.CachePolicy = noCachePolicy
        objRequest.ContentLength = byteArray.Length
        'Push the input XML doc out the output stream
        Using streamRequest = objRequest.GetRequestStream()
            ' Write the post data to the request stream
            streamRequest.Write(byteArray, 0, byteArray.Length)
            streamRequest.Close()
        End Using

        Try
            ' Error statuses are taken from the WebException's response, the same as in the
            ' blocking version.
            objResponse = Await objRequest.GetResponseAsync
        Catch ex As WebException
            objResponse = CType(ex.Response, HttpWebResponse)
        End Try

        If Not IsNothing(objResponse) Then


            Using objResponseStream As Stream = objResponse.GetResponseStream
                Using objStreamReader As New StreamReader(objResponseStream)

                    strResponse = objStreamReader.ReadToEnd
                    objResponseStream.Close()
                    objStreamReader.Close()

                End Using
            End Using
        Else
            strResponse = String.Empty
        End If

        popResponse.HttpStatus = objResponse.StatusCode
        popResponse.ReturnData = strResponse

        objResponse.Close()

        objRequest = Nothing

        Return popResponse
    End Function

    ''' <summary>
    ''' Builds the same query string as PostClick2MailFormData and sends a POST with no body. Unlike
    ''' that method, errors while reading the response body are not caught here.
    ''' </summary>
    Public Async Function PostClick2MailFormDataAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String, ByVal PostDataAsParameters As Specialized.NameValueCollection) As Task(Of RMAPIResponse)
        Dim objResponse As HttpWebResponse = Nothing
        Dim strResponse As String

        Dim popResponse As New RMAPIResponse

        ' POST the data formatted as OUTBOUND variables 
        Dim Values As New StringBuilder
        For Each key As String In PostDataAsParameters.Keys
            ' Keep a runnign total to append to the action URL
            ' such that the values are passed by both APPEND the command with ? AND ALSO POST the data
            Values.AppendFormat("{0}={1}&", WebUtility.UrlEncode(key), WebUtility.UrlEncode(PostDataAsParameters.Item(key)))
        Next
        Dim postData As String = String.Empty
        If Values.Length > 0 Then
            Values.Length -= 1
            postData = "?" & Values.ToString()
        End If

        Dim objRequest As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(String.Concat(RestURL, QueryPrefix, Query, postData)), System.Net.HttpWebRequest)

        objRequest.Method = PostMethod

        ' Add the authorization information to the header collection
        objRequest.Headers.Add(AuthInfoHeaderName, String.Concat("Basic ", AuthInfo))

        Try
            objResponse = Await objRequest.GetResponseAsync
        Catch ex As WebException
            objResponse = CType(ex.Response, HttpWebResponse)
        End Try

        ' Just return whatever the MOL server returns
        If Not IsNothing(objResponse) Then
            Using objResponseStream As Stream = objResponse.GetResponseStream
                Using objStreamReader As New StreamReader(objResponseStream)

                    strResponse = objStreamReader.ReadToEnd
                    objResponseStream.Close()
                    objStreamReader.Close()

                End Using
            End Using

            objResponse.Close()
        Else
            strResponse = String.Empty
        End If

        popResponse.HttpStatus = objResponse.StatusCode
        popResponse.ReturnData = strResponse

        objRequest = Nothing

        Return popResponse
    End Function

    ''' <summary>
    ''' Awaits the blob download, then runs the blocking multipart upload with the blob's content
    ''' stream and its name as the filename. The download response stays open until the upload
    ''' returns, and then the Using disposes it.
    ''' </summary>
    Public Async Function PostClick2MailAzureFile(ByVal blobService As IBlobService, ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String, ByVal azureFileDefinition As AzureFileDefinition, ByVal FileParameters As Specialized.NameValueCollection, ByVal DeleteFileAfterUse As Boolean) As Task(Of RMAPIResponse)
        Using fileDownloadResponse = Await blobService.DownloadAsync(New DownloadBlobRequest(azureFileDefinition))
            Return PostClick2MailStream(RestURL, AuthInfo, Query, fileDownloadResponse.Content, fileDownloadResponse.Name, FileParameters, DeleteFileAfterUse)

        End Using
    End Function

    ''' <summary>
    ''' Writes the same multipart layout as PostClick2MailStream, but with async writes, and opens
    ''' the file itself.
    ''' </summary>
    Public Async Function PostClick2MailFileAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal Query As String, ByVal LocalFilePath As String, ByVal FileParameters As Specialized.NameValueCollection, ByVal DeleteFileAfterUse As Boolean) As Task(Of RMAPIResponse)
        Dim popResponse As New RMAPIResponse
        Dim responseText As String = String.Empty

        Dim boundary As String = "---------------------------" + DateTime.Now.Ticks.ToString("x")
        Dim newLine As String = Environment.NewLine
        Dim boundaryBytes As Byte() = Text.Encoding.ASCII.GetBytes(newLine & "--" & boundary & newLine)
        Dim request As HttpWebRequest = CType(System.Net.HttpWebRequest.Create(RestURL & QueryPrefix & Query), HttpWebRequest)

        request.ContentType = String.Concat("multipart/form-data; boundary=", boundary)
        request.Method = "POST"
        request.KeepAlive = True

        request.Headers.Item(AuthInfoHeaderName) = String.Concat("Basic ", AuthInfo)

        Using requestStream As Stream = Await request.GetRequestStreamAsync()
            Dim formDataTemplate As String = "Content-Disposition: form-data; name=""{0}""{1}Content-Type: text/plain; charset=UTF-8{1}{1}{2}"

            For Each key As String In FileParameters.Keys
                Await requestStream.WriteAsync(boundaryBytes, 0, boundaryBytes.Length)
                Dim formItem = String.Format(formDataTemplate, key, newLine, FileParameters.Item(key))
                Dim formItemBytes As Byte() = Text.Encoding.UTF8.GetBytes(formItem)
                Await requestStream.WriteAsync(formItemBytes, 0, formItemBytes.Length)
            Next key

            Await requestStream.WriteAsync(boundaryBytes, 0, boundaryBytes.Length)

            ' Write the file data to the stream.
            Dim headerTemplate As String = String.Format("Content-Disposition: form-data; name=""{0}""; filename=""{1}""{2}Content-Type: {3}{2}Content-Transfer-Encoding: binary{2}{2}", "file", LocalFilePath, newLine, "application/pdf")
            Dim headerBytes As Byte() = Text.Encoding.UTF8.GetBytes(headerTemplate)

            Await requestStream.WriteAsync(headerBytes, 0, headerBytes.Length)

            ' Opened with FileShare.Read and closed before the response is fetched, so the
            ' deletion below runs with no handle open.
            Using fstr As New FileStream(LocalFilePath, FileMode.Open, FileAccess.Read)

                Dim writeBuffer(4096) As Byte
                Dim bytesRead As Integer = Await fstr.ReadAsync(writeBuffer, 0, writeBuffer.Length)

                While bytesRead > 0
                    Await requestStream.WriteAsync(writeBuffer, 0, bytesRead)
                    bytesRead = Await fstr.ReadAsync(writeBuffer, 0, writeBuffer.Length)
                End While
            End Using

            ' Write the form end boundary.
            Dim formEndBoundaryBytes As Byte() = Text.Encoding.ASCII.GetBytes(newLine & "--" & boundary & "--" & newLine)
            Await requestStream.WriteAsync(formEndBoundaryBytes, 0, formEndBoundaryBytes.Length)
        End Using

        Dim response As HttpWebResponse = Nothing
        Dim statusCode As System.Net.HttpStatusCode

        Try
            ' Status and body come from the success path or from the WebException's response, as
            ' in the blocking upload.
            response = CType(Await request.GetResponseAsync(), HttpWebResponse)
            Using responseStream As Stream = response.GetResponseStream()
                Using responseReader As StreamReader = New StreamReader(responseStream)
                    responseText = Await responseReader.ReadToEndAsync()
                End Using
            End Using

            statusCode = response.StatusCode

        Catch ex As WebException
            response = CType(ex.Response, HttpWebResponse)

            If Not response Is Nothing Then
                Using responseReader As StreamReader = New StreamReader(response.GetResponseStream())
                    ' The error body is read synchronously, unlike the success path.
                    responseText = responseReader.ReadToEnd()
                End Using
                statusCode = response.StatusCode
                response.Close()
            End If

        Finally
            request = Nothing
        End Try

        ' Only reached if no exception other than WebException was thrown, whether the upload
        ' succeeded or failed.
        If DeleteFileAfterUse Then
            File.Delete(LocalFilePath)
        End If

        ' HttpStatus is 0 and ReturnData is empty when no HTTP reply was received.
        popResponse.HttpStatus = statusCode
        popResponse.ReturnData = responseText


        Return popResponse
    End Function

End Class
