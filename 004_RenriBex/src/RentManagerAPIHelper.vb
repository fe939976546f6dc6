' Wraps HTTP calls to a token-authenticated REST API. The single GET, POST, DELETE and form-post
' methods return the raw body and status in an RMAPIResponse. The generic GET and POST variants
' loop over pages of PageSize records and deserialize each page into one typed list. Every request
' except the two authorization methods first passes the caller's API token through SplitApiToken,
' whose SplitToken result decides which token header is sent and whether a location header
' follows. File helpers download a URL to a local path, a memory stream or a blob service, and
' they upload local files as multipart forms built by GetMultipartFormData and sent by PostForm.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports Alvinex.Core.BlobStorage
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports System.Net.Http

Public Class RentManagerAPIHelper
    ''' <summary>
    ''' Location header, sent only when the token string carried a location part, i.e. when the
    ''' location differs from RMExplicitNullLocation.
    ''' </summary>
    Private Const LocationHeaderKey As String = "X-RM12Api-LocationID"
    Private Const AuthenticationRequestUri As String = "/Authentication/AuthorizeUser"
    Private Const JsonHeaderValue As String = "application/json"
    Private Const MultiPartFormDataHeaderValue As String = "multipart/form-data"
    ''' <summary>
    ''' Header used for a token without a location; a token with a location uses the partner header
    ''' below instead.
    ''' </summary>
    Private Const RMApiTokenString As String = "X-RM12Api-ApiToken"
    Private Const RMPartnerApiTokenString As String = "X-RM12Api-PartnerToken"
    ''' <summary>
    ''' Sentinel location meaning "no location given in the token string"; SplitToken compares
    ''' against it, and PostForm skips the location header for any negative value, so -2 is never
    ''' sent.
    ''' </summary>
    Private Const RMExplicitNullLocation As Integer = -2

    Private Const GetMethod As String = "GET"
    Private Const PostMethod As String = "POST"
    Private Const DeleteMethod As String = "DELETE"

    Public Const RMNullValue As Integer = -1
    Public Const RMNullDate As String = "#1/1/0001 12:00:00 AM#"
    Public Const DateFormat As String = "M/d/yyyy"
    ''' <summary>
    ''' Records per page for both paging loops; it is appended as the pagesize query parameter or
    ''' written into GetOptionsModel.PageSize, and the loops compare the server's total against it.
    ''' </summary>
    Private Const PageSize As Integer = 5000
    Public Const EnumerationNotSetValue As String = "NotSet"
    ''' <summary>
    ''' Shared by GetMultipartFormData for both the bytes written and their counts, so multipart
    ''' headers and text values are always UTF-8.
    ''' </summary>
    Private Shared ReadOnly textEncoding As Encoding = Encoding.UTF8

    ''' <summary>
    ''' Holds one parsed token/location pair and applies it as request headers; built only by
    ''' SplitApiToken.
    ''' </summary>
    Private Class SplitToken
        Private _token As String
        ''' <summary>
        ''' Stored as String though the constructor takes an Integer, so a location of 12 is kept as
        ''' "12" and the sentinel as "-2"; comparisons with RMExplicitNullLocation convert back to a
        ''' number.
        ''' </summary>
        Private _locationID As String

        Public Sub New(ByVal token As String, ByVal locationID As Integer)
            _token = token
            _locationID = locationID
        End Sub

        Public ReadOnly Property Token As String
            Get
                Return _token
            End Get
        End Property

        Public ReadOnly Property LocationID As String
            Get
                Return _locationID
            End Get
        End Property

        ''' <summary>
        ''' Chooses the header name from the location: -2 (no location in the token) gives the plain
        ''' API token header, and any real location gives the partner token header.
        ''' </summary>
        Public ReadOnly Property TokenHeaderParamName As String
            Get
                If LocationID = RMExplicitNullLocation Then
                    Return RMApiTokenString
                Else
                    Return RMPartnerApiTokenString
                End If
            End Get
        End Property

        ''' <summary>
        ''' Must run before GetResponse or GetRequestStream, since request headers cannot be changed
        ''' once the request has started.
        ''' </summary>
        Public Sub PopulateWebRequestHeader(ByRef request As WebRequest)

            ' Token header goes first; the location header is added only when a location was
            ' supplied, so a location-less token produces exactly one header.
            request.Headers.Add(TokenHeaderParamName, Token)

            If Not LocationID = RMExplicitNullLocation Then
                request.Headers.Add(LocationHeaderKey, LocationID.ToString)
            End If
        End Sub

        ''' <summary>
        ''' WebClient variant of the above; WebHeaderCollection.Add appends to an existing key, so
        ''' the download methods check for the token header before calling this on a reused client.
        ''' </summary>
        Public Sub PopulateWebClientHeader(ByRef WebClient As WebClient)
            WebClient.Headers.Add(TokenHeaderParamName, Token)
            If Not LocationID = RMExplicitNullLocation Then
                WebClient.Headers.Add(LocationHeaderKey, LocationID.ToString)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Parses "token|location". For example, "abc|12" gives token "abc" with location 12 and both
    ''' headers, "abc" gives location -2 and only the token header, "abc|x" throws because x is not
    ''' numeric, "a|b|c" throws for too many parts, and an empty or Nothing token always throws.
    ''' </summary>
    Private Function SplitApiToken(ByVal APIToken As String) As SplitToken
        Dim results As SplitToken

        If Not String.IsNullOrEmpty(APIToken) Then

            Dim split As String() = APIToken.Split("|")

            ' Exactly one separator means a location part follows; that part must pass IsNumeric
            ' before CInt converts it.
            If split.Length = 2 Then
                If IsNumeric(split(1)) Then
                    results = New SplitToken(split(0), CInt(split(1)))
                Else
                    Throw New Exception(String.Format($"'{split(1)}' is not a valid location id for RentManagerAPI; found in SplitToken '{APIToken}'"))
                End If
            ElseIf split.Length > 2 Then
                Throw New Exception(String.Format($"SplitToken has more parameters than expected; as found in '{APIToken}'"))
            Else
                ' No separator: the whole string is the token and the location becomes the
                ' sentinel.
                results = New SplitToken(split(0), RMExplicitNullLocation)
            End If
        Else
            Throw New Exception($"Cannot use RentManagerAPIHelper without a token.")
        End If
        Return results
    End Function

    'Public Enum for the ReturnType option on Reports
    ' defaulted to PDFStream, now that we don't store copies of the reports.
    Public Enum GetOptionsReturnType
        ReturnTypePDFStream = 0
        ReturnTypePDFUrl = 1
        ReturnTypeHTML = 2
        ReturnJSONStream = 3
    End Enum

    ''' <summary>
    ''' Maps the enum to the option string sent to the server; an integer cast to the enum that
    ''' matches no member falls back to the PDF stream value, like the default.
    ''' </summary>
    Public Function GetOptionsReturnTypeAsString(ReturnType As GetOptionsReturnType) As String

        ' By default we want the return to be a stream of a PDF!
        Dim returnString As String = "ReturnPDFStream"

        Select Case ReturnType
            Case GetOptionsReturnType.ReturnTypeHTML
                returnString = "ReturnHTMLStream"

            Case GetOptionsReturnType.ReturnTypePDFStream
                returnString = "ReturnPDFStream"

            Case GetOptionsReturnType.ReturnTypePDFUrl
                returnString = "ReturnPDFUrl"

            Case GetOptionsReturnType.ReturnJSONStream
                returnString = "ReturnJSONStream"

            Case Else
                returnString = "ReturnPDFStream"
        End Select

        Return returnString
    End Function

    ''' <summary>
    ''' Performs one GET on RestURL &amp; Query with no retry. An HTTP error status still yields its
    ''' body and status, because the WebException's Response is read like a normal one. A failure
    ''' with no response at all leaves HttpStatus unset and puts a status text into ReturnData.
    ''' </summary>
    Public Function GetRentManagerData(ByVal RestURL As String,
                                       ByVal APIToken As String,
                                       ByVal Query As String) As RMAPIResponse
        Dim RestResponse As HttpWebResponse = Nothing
        Dim status As WebExceptionStatus = WebExceptionStatus.Success
        Dim responseFromRent As String
        Dim results As New RMAPIResponse
        Dim pagination As New LinkHeader

        Dim request As WebRequest = WebRequest.Create(RestURL & Query)
        ' NoCacheNoStore keeps successive page requests for the same base query from being
        ' answered out of a local cache.
        Dim rcp As Cache.RequestCachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.NoCacheNoStore)
        request.Method = GetMethod
        request.ContentType = JsonHeaderValue

        ' Throws for an empty or malformed token before any network call, and outside the Try
        ' below, so that exception reaches the caller.
        SplitApiToken(APIToken).PopulateWebRequestHeader(request)

        request.CachePolicy = rcp

        Try
            RestResponse = request.GetResponse()
        Catch ex As WebException
            ' ex.Response is Nothing for failures such as DNS errors or timeouts; that case falls
            ' through to the status-text branch below.
            RestResponse = CType(ex.Response, HttpWebResponse)
            status = ex.Status
        End Try

        If Not IsNothing(RestResponse) Then
            ' Pagination is read only when x-total-results parses to a positive integer and a link
            ' header exists; otherwise Pagination stays the freshly created LinkHeader from above.
            If Not RestResponse.Headers("x-total-results") Is Nothing Then
                Dim RestResponsex_total As String = RestResponse.Headers("x-total-results")
                Dim RestResponsex_total_int As Integer
                If Integer.TryParse(RestResponsex_total, RestResponsex_total_int) Then
                    If RestResponsex_total_int > 0 Then
                        Dim RestResponseLink As String = RestResponse.Headers("link")
                        If String.IsNullOrEmpty(RestResponseLink) = False Then
                            ' The total is passed along with the raw link header; the paging loops
                            ' later read NextLink and TotalRecords from the result.
                            pagination = LinkHeader.LinksFromHeader(RestResponseLink, RestResponsex_total_int)
                        End If

                    End If
                End If
            End If

            ' The body is read for both success and error responses, so ReturnData may hold an
            ' error payload; callers must check HttpStatus.
            Dim stream As Stream = RestResponse.GetResponseStream
            Dim sr As New StreamReader(stream)
            responseFromRent = sr.ReadToEnd

            stream.Close()
            sr.Close()

            results.ReturnData = responseFromRent
            results.HttpStatus = RestResponse.StatusCode
            RestResponse.Close()

        Else
            ' For example, a timeout gives "WebException Status: Timeout", with HttpStatus left at
            ' its default.
            responseFromRent = $"WebException Status: {status.ToString}"
        End If
        results.ReturnData = responseFromRent
        results.Pagination = pagination
        request = Nothing
        Return results
    End Function

    ''' <summary>
    ''' Fetches all pages of a GET query and concatenates them into ValueList.
    ''' QueryBaseNoPagingParams must already contain a "?", since paging parameters are appended
    ''' with "&amp;".
    ''' </summary>
    Public Function GetRentManagerData(Of T)(
            ByVal RestURL As String,
            ByVal APIToken As String,
            ByVal QueryBaseNoPagingParams As String) As PFDataResponse(Of T)

        Dim PageNumber As Integer = 1  ' we used base on page # 1 not 0
        Dim returnData As New PFDataResponse(Of T)
        Dim returnValue As List(Of T) = New List(Of T)

        ' The Rent Manager REST API uses Paging
        ' We'll loop to get all the pages
        ' Header information will have the total # of records to know if 
        ' there are more pages
        Dim queryFromBaseNoPagingParams As String
        ' For example, "/Units?filters=X" becomes "/Units?filters=X&pagesize=5000", and the loop
        ' then adds "&pagenumber=1", "&pagenumber=2" and so on.
        Dim Query As String = QueryBaseNoPagingParams & $"&pagesize={PageSize}"

        Dim ResponseFromRentManager As RMAPIResponse
        ' Continues only while the last page was processed with ReturnCode 0, the response carried
        ' a next link, and the server's total exceeds one page. With a total of 3000 it stops
        ' after one request even if a link is present. With a total of 12000 it keeps requesting
        ' until a response has no next link.
        Do
            ' Rebuilt from Query on every pass so that page number parameters do not accumulate.
            queryFromBaseNoPagingParams = Query & $"&pagenumber={PageNumber}"

            ResponseFromRentManager = GetRentManagerData(RestURL, APIToken, queryFromBaseNoPagingParams)
            ' The response is judged through ProcessRMAPIError; ReturnCode and ReturnDataAsJSON
            ' are read from returnData only after this call.
            returnData.ProcessRMAPIError(ResponseFromRentManager, True)
            If returnData.ReturnCode = 0 Then
                If Not String.IsNullOrEmpty(returnData.ReturnDataAsJSON) Then
                    ' Each page must deserialize as a JSON array of T; any other JSON shape throws
                    ' from JsonConvert and leaves this method.
                    returnValue.AddRange(JsonConvert.DeserializeObject(Of IList(Of T))(returnData.ReturnDataAsJSON))
                    ' The page number advances only after a page's data has been appended.
                    PageNumber += 1
                End If
            End If

            ' we probably only want to keep going if...
            ' we actually have some Json
            ' and... we have a next page link (if that's null, we're on the last page)
            ' and... the total records is more than one page of results
        Loop While (returnData.ReturnCode = 0) _
        AndAlso (ResponseFromRentManager.Pagination.NextLink IsNot Nothing) _
        AndAlso (ResponseFromRentManager.Pagination.TotalRecords > PageSize)

        ' An empty result is reported as Nothing rather than an empty list, so callers must
        ' null-check ValueList.
        If returnValue.Count <> 0 Then
            returnData.ValueList = returnValue
        Else
            returnData.ValueList = Nothing
        End If

        Return returnData
    End Function

    ''' <summary>
    ''' Sends a HEAD request with the token headers. The result is True only when GetResponse
    ''' returns without throwing, so a 404, a 401 or a network failure all give False. An invalid
    ''' token throws from SplitApiToken before the Try.
    ''' </summary>
    Public Function URLExists(ByVal url As String, ByVal APIToken As String) As Boolean
        Dim bURLIsGood As Boolean = False

        Dim RestResponse As HttpWebResponse = Nothing
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.Method = "HEAD"

        SplitApiToken(APIToken).PopulateWebRequestHeader(request)

        Try
            RestResponse = request.GetResponse()
            bURLIsGood = True
        Catch ex As WebException
            Dim exMessage As String = ex.Message
            Dim statusString As String = ex.Message

        Finally
            ' Closing in Finally releases the connection whether or not the request succeeded.
            If RestResponse IsNot Nothing Then
                RestResponse.Close()
            End If
        End Try

        Return bURLIsGood

    End Function

    ' use URLExists to determine if this is possible for a given url...
    Public Function GetRentManagerFileAsMemoryStream(ByVal FileURL As String, ByVal APIToken As String, ByRef outMemStream As MemoryStream) As PFDataResponse

        ' Copies the whole response body into the caller's stream at its current position, which
        ' is then left at the end, so the caller must rewind before reading. outMemStream must
        ' already exist. On a WebException, ReturnCode becomes the exception's non-zero HResult
        ' and any error body is passed to ProcessRMAPIError.
        Dim returnData As New PFDataResponse

        Try
            Using WebClient = New WebClient
                SplitApiToken(APIToken).PopulateWebClientHeader(WebClient)

                ' The download is streamed straight into outMemStream; a failure part-way leaves
                ' whatever bytes were already copied in the stream.
                WebClient.OpenRead(FileURL).CopyTo(outMemStream)
            End Using
            returnData.ReturnCode = 0
        Catch ex As WebException


            returnData.ReturnCode = ex.HResult
            returnData.ErrorMessage = ex.Message

            ' An error response, when present, supplies the HTTP status and a body that is wrapped
            ' in an RMAPIResponse for the shared error handling.
            Dim HttpResp As HttpWebResponse = ex.Response
            If HttpResp IsNot Nothing Then
                returnData.HttpStatus = HttpResp.StatusCode
                Using sr As StreamReader = New StreamReader(HttpResp.GetResponseStream)
                    Dim RMApiResp As New RMAPIResponse
                    Dim responseFromRent = sr.ReadToEnd
                    RMApiResp.HttpStatus = HttpResp.StatusCode
                    RMApiResp.ReturnData = responseFromRent
                    returnData.ProcessRMAPIError(RMApiResp, False)
                End Using

            End If

        End Try

        Return returnData
    End Function

    ''' <summary>
    ''' Downloads FileURL to LocalFilePath and reports the outcome as ReturnCode 0 or an exception
    ''' HResult. The Using block disposes whichever client is used, including a supplied
    ''' OuterWebClient, so a caller cannot reuse that client afterwards. Token parse errors are not
    ''' caught by either handler and propagate.
    ''' </summary>
    Public Function CreateLocalFileFromRentManagerUrl(ByVal FileURL As String, ByVal LocalFilePath As String, ByVal APIToken As String, Optional ByRef OuterWebClient As WebClient = Nothing, Optional ByVal logger As ILogger = Nothing) As PFDataResponse

        logger = If(logger, NullLogger.Instance)

        Dim returnData As New PFDataResponse

        Using WebClient As WebClient = If(OuterWebClient, New WebClient)
            Try
                Dim SplitToken = SplitApiToken(APIToken)
                ' Token headers are added only if the client does not already carry the chosen
                ' token header, so a client prepared by the caller keeps its headers and none are
                ' added twice.
                If WebClient IsNot Nothing _
                    AndAlso Not WebClient.Headers.AllKeys.Contains(SplitToken.TokenHeaderParamName) Then

                    SplitToken.PopulateWebClientHeader(WebClient)
                End If

                WebClient.DownloadFile(FileURL, LocalFilePath)
                returnData.ReturnCode = 0

            Catch exw As WebException
                logger.LogError(exw, "Z) WebException occurred trying to fetch file in CreateLocalFileFromRentManagerUrl.")
                logger.LogInformation($"Z) FileURL: {FileURL}")
                logger.LogInformation($"Z) LocalFilePath: {LocalFilePath}")
                logger.LogInformation($"Z) APIToken has no value?: {String.IsNullOrEmpty(APIToken)}")

                returnData.ReturnCode = exw.HResult
                returnData.ErrorMessage = exw.Message

                ' When the server answered, its status and body replace the exception message,
                ' giving the caller the server's own error text.
                Dim HttpResp As HttpWebResponse = exw.Response
                If HttpResp IsNot Nothing Then

                    returnData.HttpStatus = HttpResp.StatusCode

                    Dim outString As String = (New StreamReader(HttpResp.GetResponseStream)).ReadToEnd
                    returnData.ErrorMessage = outString
                End If

                ' Diagnostic only: it logs the target directory, whether it exists, and whether a
                ' GUID-named test file can be written there. It then deletes that file; failures
                ' here are logged and never change returnData.
                Try
                    Dim dirName As String = System.IO.Path.GetDirectoryName(LocalFilePath)
                    logger.LogInformation($"Z) Out Directory: @[{dirName}].")
                    logger.LogInformation($"Z) Path Exists?: {System.IO.Directory.Exists(dirName)}.")

                    Dim logTestFileName As String = Guid.NewGuid.ToString
                    Dim logTestFilePath As String = System.IO.Path.Combine(dirName, logTestFileName)
                    Try
                        System.IO.File.WriteAllText(logTestFilePath, DateTime.UtcNow.ToLongDateString)

                        logger.LogInformation("Writing file to Out Directory test: Passed")
                    Catch exDir As Exception
                        logger.LogInformation("Writing file to Out Directory test: Failed")
                        logger.LogError(exDir, "Z) Exception occurred attempting to write a temp file in Out Directory.")
                    Finally
                        Try
                            ' Runs even if the write failed; File.Delete does not throw when the
                            ' file does not exist.
                            System.IO.File.Delete(logTestFilePath)
                        Catch exDel As Exception
                            logger.LogError(exDel, "Z) Exception deleting temp file created in Out Directory.")
                        End Try
                    End Try

                Catch exp As Exception
                    logger.LogError(exp, "Z) Exception testing paths in CreateLocalFileFromRentManagerUrl.")
                    '' io problem?
                    '' permissions?
                End Try

            Catch exh As HttpRequestException
                ' Records the HResult and message only, since this exception type carries no HTTP
                ' response.
                logger.LogError(exh, "ZB) HttpRequestException occurred trying to fetch file in CreateLocalFileFromRentManagerUrl.")
                logger.LogInformation($"ZB) FileURL: {FileURL}")
                logger.LogInformation($"ZB) LocalFilePath: {LocalFilePath}")
                logger.LogInformation($"ZB) APIToken has no value?: {String.IsNullOrEmpty(APIToken)}")
                returnData.ReturnCode = exh.HResult
                returnData.ErrorMessage = exh.Message

            End Try

        End Using

        Return returnData

    End Function

    ''' <summary>
    ''' Sends PostData as a JSON POST body and returns the body and status like the GET version. The
    ''' request timeout of 600000 ms is 10 minutes.
    ''' </summary>
    Public Function PostRentManagerData(ByVal RestURL As String,
                                        ByVal APIToken As String,
                                        ByVal Query As String,
                                        ByVal PostData As String,
                                        Optional ByVal logger As ILogger = Nothing) As RMAPIResponse

        logger = If(logger, NullLogger.Instance)

        Dim RestResponse As HttpWebResponse = Nothing
        Dim status As WebExceptionStatus = WebExceptionStatus.Success
        Dim responseFromRent As String
        Dim results As New RMAPIResponse
        Dim pagination As New LinkHeader

        Dim request As WebRequest = WebRequest.Create(RestURL & Query)
        Dim rcp As Cache.RequestCachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.NoCacheNoStore)
        request.Method = PostMethod
        request.ContentType = JsonHeaderValue
        request.Timeout = 600000

        ' Token headers must be set before GetRequestStream below starts sending the request.
        SplitApiToken(APIToken).PopulateWebRequestHeader(request)

        ' ContentLength is the UTF-8 byte count, not the character count; for example, "é" is one
        ' character but two bytes.
        Dim byteData As Byte() = Encoding.UTF8.GetBytes(PostData)
        request.CachePolicy = rcp
        request.ContentLength = byteData.Length
        ' The body is written before the Try, so a connection failure while opening the request
        ' stream throws to the caller instead of reaching the handler below.
        request.GetRequestStream.Write(byteData, 0, byteData.Length)

        Try
            RestResponse = request.GetResponse()
        Catch exa As WebException
            RestResponse = CType(exa.Response, HttpWebResponse)
            status = exa.Status
            logger.LogError(exa, "Unexpected WebException occurred in PostRentManagerData")
            Try
                logger.LogInformation($"RestURL was: [{RestURL}]")
                logger.LogInformation($"WebException Status was: [{status}]")
                logger.LogInformation($"APIToken has no value?: [{String.IsNullOrEmpty(APIToken)}]")
                logger.LogInformation($"Query was: [{Query}]")
                ' PostData is logged as the message of a wrapper exception, so it appears in the
                ' logged exception rather than in the message template.
                logger.LogInformation(New Exception(($"The post data: [{PostData}]")), $"PostData was: [see exception value]")
            Catch ex As Exception
                logger.LogInformation(ex, "Unexpected exception occurred while trying to the parameters of the PostRentManagerData call.")
            End Try
        End Try

        If Not IsNothing(RestResponse) Then
            If Not RestResponse.Headers("x-total-results") Is Nothing Then
                Dim RestResponsex_total As String = RestResponse.Headers("x-total-results")
                Dim RestResponsex_total_int As Integer
                If Integer.TryParse(RestResponsex_total, RestResponsex_total_int) Then
                    If RestResponsex_total_int > 0 Then
                        Dim RestResponseLink As String = RestResponse.Headers("link")
                        If String.IsNullOrEmpty(RestResponseLink) = False Then
                            pagination = LinkHeader.LinksFromHeader(RestResponseLink, RestResponsex_total_int)
                        End If

                    End If
                End If
            End If

            ' As in the GET version, error responses are read too, so ReturnData may hold an error
            ' payload next to a non-success HttpStatus.
            Dim stream As Stream = RestResponse.GetResponseStream
            Dim sr As New StreamReader(stream)
            responseFromRent = sr.ReadToEnd

            results.HttpStatus = RestResponse.StatusCode

            stream.Close()
            sr.Close()
            RestResponse.Close()

        Else
            responseFromRent = $"WebException Status: {status.ToString}"
        End If
        results.ReturnData = responseFromRent
        results.Pagination = pagination
        request = Nothing
        Return results
    End Function


    ''' <summary>
    ''' POST counterpart of the paging GET: paging travels in the JSON body instead of the query
    ''' string. GetOptions is the caller's object and is modified in place. PageSize is overwritten
    ''' with 5000, and PageNumber holds the last requested page when the method returns.
    ''' </summary>
    Public Function PostRentManagerData(Of T)(ByVal RestURL As String,
                                             ByVal APIToken As String,
                                             ByVal RMQuery As String,
                                             ByVal GetOptions As GetOptionsModel) As PFDataResponse(Of T)


        Dim queryPageNumber As Integer = 1  ' we used base on page # 1 not 0
        Dim returnData As New PFDataResponse(Of T)
        Dim returnValue As List(Of T) = New List(Of T)


        ' The Rent Manager REST API uses Paging
        ' We'll loop to get all the pages
        ' Header information will have the total # of records to know if
        ' there are more pages
        Dim queryPostData As String
        GetOptions.PageSize = PageSize

        Dim ResponseFromRentManager As RMAPIResponse
        Do
            GetOptions.PageNumber = queryPageNumber
            ' Serialized again on every pass so that each request body carries the current page
            ' number.
            queryPostData = Newtonsoft.Json.JsonConvert.SerializeObject(GetOptions)

            ' Nothing for the logger makes the inner call use NullLogger, so per-page failures are
            ' not logged.
            ResponseFromRentManager = PostRentManagerData(RestURL, APIToken, RMQuery, queryPostData, Nothing)
            returnData.ProcessRMAPIError(ResponseFromRentManager, True)
            If returnData.ReturnCode = 0 Then
                If Not String.IsNullOrEmpty(returnData.ReturnDataAsJSON) Then
                    returnValue.AddRange(JsonConvert.DeserializeObject(Of IList(Of T))(returnData.ReturnDataAsJSON))
                    queryPageNumber += 1
                End If
            End If

            ' we probably only want to keep going if...
            ' we actually have some Json
            ' and... we have a next page link (if that's null, we're on the last page)
            ' and... the total records is more than one page of results
        Loop While (returnData.ReturnCode = 0) _
            AndAlso (ResponseFromRentManager.Pagination.NextLink IsNot Nothing) _
            AndAlso (ResponseFromRentManager.Pagination.TotalRecords > PageSize)

        If returnValue.Count <> 0 Then
            returnData.ValueList = returnValue
        Else
            returnData.ValueList = Nothing
        End If

        Return returnData
    End Function


    ''' <summary>
    ''' Sends a DELETE with no body. Error responses are read like successes. When no response
    ''' exists, ReturnData is empty and HttpStatus stays at its default, which is the only sign of a
    ''' transport failure.
    ''' </summary>
    Public Function DeleteRentManagerData(ByVal RestURL As String, ByVal APIToken As String, ByVal Query As String) As RMAPIResponse
        Dim RestResponse As HttpWebResponse = Nothing
        Dim responseFromServer As String
        Dim Results As New RMAPIResponse
        Dim request As WebRequest = WebRequest.Create(RestURL & Query)
        Dim rcp As Cache.RequestCachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.NoCacheNoStore)

        request.Method = DeleteMethod
        request.ContentType = JsonHeaderValue

        SplitApiToken(APIToken).PopulateWebRequestHeader(request)

        request.CachePolicy = rcp

        Try
            RestResponse = request.GetResponse()
        Catch ex As WebException
            RestResponse = CType(ex.Response, HttpWebResponse)
        End Try

        If Not IsNothing(RestResponse) Then
            Dim stream As Stream = RestResponse.GetResponseStream
            Dim sr As New StreamReader(stream)
            responseFromServer = sr.ReadToEnd
            stream.Close()
            sr.Close()
        Else
            responseFromServer = String.Empty
        End If
        If RestResponse IsNot Nothing Then Results.HttpStatus = RestResponse.StatusCode
        Results.ReturnData = responseFromServer
        If RestResponse IsNot Nothing Then RestResponse.Close()

        request = Nothing
        Return Results
    End Function

    ''' <summary>
    ''' Downloads FileURL to LocalFilePath, uploads that file as a multipart form with a description
    ''' payload, and then deletes the local copy. A failed download skips the upload and returns the
    ''' download's status and message instead.
    ''' </summary>
    Public Function PostRentManagerFile(ByVal RestURL As String, ByVal APIToken As String, ByVal Query As String, ByVal FileURL As String, ByVal LocalFilePath As String, Optional ByVal logger As ILogger = Nothing) As RMAPIResponse

        logger = If(logger, NullLogger.Instance)

        Dim returnData As New RMAPIResponse

        Dim RestResponse As HttpWebResponse
        Dim requestURL As String = Query

        Dim CreateFileResult As PFDataResponse = CreateLocalFileFromRentManagerUrl(FileURL, LocalFilePath, APIToken, Nothing, logger)
        ' A download reported as successful but leaving no file is turned into a failure with
        ' ReturnCode -5, so the upload branch below is skipped.
        If CreateFileResult.ReturnCode = 0 AndAlso Not File.Exists(LocalFilePath) Then
            CreateFileResult.ReturnCode = -5
            returnData.HttpStatus = Net.HttpStatusCode.NotFound
            CreateFileResult.ErrorMessage = "The file downloaded from the given URL could not be found at the given path. Likely the download didn't work."
        End If

        If CreateFileResult.ReturnCode = 0 Then

            Dim formData As New Dictionary(Of String, Object)

            Try
                Dim uploadFile As New FileParameter With {
                    .File = File.ReadAllBytes(LocalFilePath),
                    .FileName = Path.GetFileName(LocalFilePath)
                    }
                ' Builds the description JSON by string concatenation; for file name "lease.pdf"
                ' the value is {"Description":"lease.pdf"}.
                formData.Add("Payload", "{""Description"":" & """" & uploadFile.FileName & """" & "}")
                formData.Add("fileToUpload", uploadFile)
            Catch exr As Exception
                logger.LogError(exr, "Y) Exception occurred while atempting to read file in PostRentManagerFile.")
                logger.LogInformation($"Y) FileURL: @[{FileURL}].")
                logger.LogInformation($"Y) LocalFilePath: @[{LocalFilePath}].")
            End Try

            Dim userAgent As String = ""
            ' SplitToken.LocationID is a String that is converted to the Integer parameter of
            ' MultiPartFormPost; "-2" becomes -2, so PostForm omits the location header.
            Dim SplitToken = SplitApiToken(APIToken)

            Try
                RestResponse = MultiPartFormPost(RestURL & requestURL, userAgent, formData, SplitToken.TokenHeaderParamName,
                                        SplitToken.Token, SplitToken.LocationID)

            Catch ex As WebException
                logger.LogError(ex, "X) WebException occurred while atempting to PostRentManagerFile.")
                logger.LogInformation($"X) RestURL {RestURL}.")
                logger.LogInformation($"X) requestURL {requestURL}.")
                logger.LogInformation($"X) TokenHeaderParamName {SplitToken.TokenHeaderParamName}.")
                logger.LogInformation($"X) APIToken has no value?: {String.IsNullOrEmpty(SplitToken.Token)}")
                logger.LogInformation($"X) LocationID {SplitToken.LocationID}.")

                ' An HTTP error status arrives as a WebException whose Response is still read
                ' below; without a response, RestResponse stays Nothing and ReturnData stays
                ' unset.
                RestResponse = ex.Response
            End Try

            ' The downloaded copy is removed once the post has returned or failed with a
            ' WebException; any other exception from the post propagates before this line and
            ' leaves the file in place.
            File.Delete(LocalFilePath)

            If RestResponse IsNot Nothing Then
                Try
                    returnData.HttpStatus = RestResponse.StatusCode
                    ' Reads the body of both successful and error responses into ReturnData.
                    Dim responseFromServer As String = (New StreamReader(RestResponse.GetResponseStream)).ReadToEnd()
                    returnData.ReturnData = responseFromServer
                Catch ex As Exception
                    logger.LogError(ex, "W) Exception occurred while atempting read stream in PostRentManagerFile response.")
                    logger.LogInformation($"W) RestURL {RestURL}.")
                    logger.LogInformation($"W) requestURL {requestURL}.")
                    logger.LogInformation($"W) TokenHeaderParamName {SplitToken.TokenHeaderParamName}.")
                    logger.LogInformation($"W) APIToken has no value?: {String.IsNullOrEmpty(SplitToken.Token)}")
                    logger.LogInformation($"W) LocationID {SplitToken.LocationID}.")
                    returnData.ReturnData = ex.Message
                Finally
                    Try
                        ' Close is wrapped so that a failure while closing cannot replace the
                        ' result already stored.
                        RestResponse.Close()
                    Catch exx As Exception
                        '' empty catch
                    End Try
                End Try
            End If
        Else
            returnData.HttpStatus = CreateFileResult.HttpStatus
            returnData.ReturnData = CreateFileResult.ErrorMessage
        End If

        Return returnData
    End Function

    ''' <summary>
    ''' Posts caller-built form parameters: values of type FileParameter become file parts and all
    ''' others become plain text fields. Exceptions other than WebException propagate from the post.
    ''' </summary>
    Public Function PostRentManagerFiles(ByVal RestURL As String, ByVal APIToken As String, ByVal Query As String, ByVal postParameters As Dictionary(Of String, Object)) As RMAPIResponse
        Dim returnData As New RMAPIResponse
        Dim RestResponse As HttpWebResponse
        Dim userAgent As String = ""
        Dim requestURL As String = Query
        ' Parsed before the Try, so an invalid token throws to the caller.
        Dim SplitToken = SplitApiToken(APIToken)

        Try
            RestResponse = MultiPartFormPost(RestURL & requestURL, userAgent, postParameters, SplitToken.TokenHeaderParamName, SplitToken.Token,
                                  SplitToken.LocationID)
        Catch ex As WebException
            RestResponse = ex.Response
        End Try

        If RestResponse IsNot Nothing Then
            Try
                returnData.HttpStatus = RestResponse.StatusCode
                Dim responseFromServer As String = (New StreamReader(RestResponse.GetResponseStream)).ReadToEnd()
                returnData.ReturnData = responseFromServer

            Catch ex As Exception
                returnData.ReturnData = ex.Message
            Finally
                Try
                    RestResponse.Close()
                Catch exx As Exception
                    '' empty catch
                End Try
            End Try
        End If

        Return returnData
    End Function

    ''' <summary>
    ''' Uploads an existing local file as a multipart form without downloading it first, and never
    ''' deletes it. A missing file returns NotFound with a message before any token parsing or
    ''' network call.
    ''' </summary>
    Public Function PostRentManagerFile(ByVal RestURL As String, ByVal APIToken As String, ByVal Query As String, ByVal LocalExistingFilePath As String, Optional ByVal logger As ILogger = Nothing) As RMAPIResponse

        logger = If(logger, NullLogger.Instance)

        Dim returnData As New RMAPIResponse
        Dim RestResponse As HttpWebResponse

        Dim requestURL As String = Query

        If Not System.IO.File.Exists(LocalExistingFilePath) Then
            returnData.HttpStatus = Net.HttpStatusCode.NotFound
            returnData.ReturnData = "The file could not be read from local file path."
            logger.LogError($"{returnData.ReturnData}@[{LocalExistingFilePath}]")
            Return returnData
        End If

        ' The whole file is loaded into memory; GetMultipartFormData later copies it again into
        ' the form buffer.
        Dim fileBytes() As Byte = System.IO.File.ReadAllBytes(LocalExistingFilePath)

        Dim formData As New Dictionary(Of String, Object)
        Dim uploadFile As New FileParameter With {
            .File = fileBytes,
            .FileName = Path.GetFileName(LocalExistingFilePath)
            }
        ' Same description payload as the download-and-upload overload, e.g.
        ' {"Description":"report.pdf"}.
        formData.Add("Payload", "{""Description"":" & """" & uploadFile.FileName & """" & "}")
        formData.Add("fileToUpload", uploadFile)

        Dim userAgent As String = ""
        Dim SplitToken = SplitApiToken(APIToken)

        Try
            RestResponse = MultiPartFormPost(RestURL & requestURL, userAgent, formData, SplitToken.TokenHeaderParamName, SplitToken.Token,
                                  SplitToken.LocationID)
        Catch ex As WebException
            logger.LogError(ex, "X) WebException occurred while attempting to PostRentManagerFile.")
            logger.LogInformation($"X) RestURL {RestURL}.")
            logger.LogInformation($"X) requestURL {requestURL}.")
            logger.LogInformation($"X) TokenHeaderParamName {SplitToken.TokenHeaderParamName}.")
            logger.LogInformation($"X) APIToken has no value?: {String.IsNullOrEmpty(SplitToken.Token)}")
            logger.LogInformation($"X) LocationID {SplitToken.LocationID}.")

            RestResponse = ex.Response
        End Try

        If RestResponse IsNot Nothing Then
            Try
                returnData.HttpStatus = RestResponse.StatusCode
                Dim posterEr As String = (New StreamReader(RestResponse.GetResponseStream)).ReadToEnd()
                returnData.ReturnData = posterEr

            Catch ex As Exception
                logger.LogError(ex, "W) Exception occurred while atempting read stream in PostRentManagerFile response.")
                logger.LogInformation($"W) RestURL {RestURL}.")
                logger.LogInformation($"W) requestURL {requestURL}.")
                logger.LogInformation($"W) TokenHeaderParamName {SplitToken.TokenHeaderParamName}.")
                logger.LogInformation($"W) APIToken has no value?: {String.IsNullOrEmpty(SplitToken.Token)}")
                logger.LogInformation($"W) LocationID {SplitToken.LocationID}.")

                returnData.ReturnData = ex.Message
            Finally
                Try
                    RestResponse.Close()
                Catch exx As Exception
                    '' empty catch
                End Try
            End Try
        End If

        Return returnData
    End Function

    ' Authenitcaiton query is its own uri as it's a bit different from other post/gets
    Public Function AuthorizeUser(ByVal RestURL As String, ByVal uam As RentManagerUserAuthorizationModel) As String
        Dim token As String = String.Empty
        Dim RestResponse As HttpWebResponse = Nothing

        Dim uriBase As New Uri(RestURL)
        Dim request As HttpWebRequest = WebRequest.Create(New Uri(uriBase, AuthenticationRequestUri))

        Dim rcp As Cache.RequestCachePolicy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.NoCacheNoStore)
        request.Method = PostMethod
        request.ContentType = JsonHeaderValue
        request.Accept = JsonHeaderValue
        request.CachePolicy = rcp

        Dim PostDataString As String = JsonConvert.SerializeObject(uam)
        Dim byteData As Byte() = Encoding.UTF8.GetBytes(PostDataString)
        request.ContentLength = byteData.Length

        ' The request stream is closed before GetResponse, which finishes sending the body.
        Dim postStream As Stream = request.GetRequestStream
        postStream.Write(byteData, 0, byteData.Length)
        postStream.Close()

        ' send the post, and get the response/Check for caught exceptions
        Try
            RestResponse = request.GetResponse()
        Catch ex As WebException      ' probably never be used in current dev, but good for debugging
            RestResponse = CType(ex.Response, HttpWebResponse)
        End Try

        ' If we got no exceptions, we had a successful authentication
        If IsNothing(RestResponse) = False Then
            ' Only status 200 is accepted; any other status, including other 2xx codes, returns
            ' the empty token.
            If RestResponse.StatusCode = HttpStatusCode.OK Then

                Dim stream As Stream = RestResponse.GetResponseStream
                Dim sr As New StreamReader(stream)
                Dim responseFromRent As String = sr.ReadToEnd

                stream.Close()
                sr.Close()

                If Not String.IsNullOrWhiteSpace(responseFromRent) Then
                    ' The body arrives as a JSON string, so the surrounding quotes are stripped:
                    ' "\"abc\"" becomes abc.
                    token = responseFromRent.Trim(""""c)
                End If

                RestResponse.Close()

            End If
        End If

        Return token

    End Function

    ''' <summary>
    ''' Builds a multipart body with a fresh boundary and hands it to PostForm. The boundary is ten
    ''' dashes plus the GUID's 32 hex digits, and it changes on every call.
    ''' </summary>
    Private Function MultiPartFormPost(ByVal postUrl As String,
                                       ByVal userAgent As String,
                                       ByVal postParameters As Dictionary(Of String, Object),
                                       headerkey As String,
                                       headervalue As String,
                                       locationID As Integer) As HttpWebResponse
        ' boundary used to seperate different post entries
        Dim boundary As String = String.Format("----------{0:N}", Guid.NewGuid())

        ' The same boundary must appear in this header and inside the body, or the server cannot
        ' split the parts.
        Dim contentType As String = "multipart/form-data; boundary=" & boundary

        Dim formData As Byte() = GetMultipartFormData(postParameters, boundary)

        Return PostForm(postUrl, userAgent, contentType, formData, headerkey, headervalue, locationID)
    End Function

    ''' <summary>
    ''' Sends prepared bytes as a POST with one token header and an optional location header. A URL
    ''' whose scheme does not produce an HttpWebRequest throws here. Error statuses surface as
    ''' WebException from GetResponse, which the callers catch.
    ''' </summary>
    Private Function PostForm(ByVal postUrl As String, ByVal userAgent As String, ByVal contentType As String, ByVal formData As Byte(), ByVal headerkey As String, ByVal headervalue As String,
                              ByVal locationID As Integer) As HttpWebResponse

        Dim request As HttpWebRequest = TryCast(WebRequest.Create(postUrl), HttpWebRequest)

        If request Is Nothing Then
            Throw New NullReferenceException("request is not a http request")
        End If

        ' Set up the request properties.
        request.Method = PostMethod
        request.ContentType = contentType
        request.UserAgent = userAgent
        ' A new empty cookie container per request means no cookies are carried between posts.
        request.CookieContainer = New CookieContainer()
        request.ContentLength = formData.Length
        request.Headers.Add(headerkey, headervalue)
        ' Only a non-negative location is sent, so the -2 sentinel for location-less tokens never
        ' produces this header.
        If locationID >= 0 Then request.Headers.Add(LocationHeaderKey, locationID.ToString)


        ' Send the form data to the request.
        Using requestStream As Stream = request.GetRequestStream()
            requestStream.Write(formData, 0, formData.Length)
            requestStream.Close()
        End Using

        ' TryCast yields Nothing only if the response is not an HTTP response; the callers treat
        ' Nothing as "no response".
        Return TryCast(request.GetResponse(), HttpWebResponse)
    End Function

    ''' <summary>
    ''' Serializes parameters into one multipart/form-data body. For a text field followed by a
    ''' file, the bytes are "--B", CRLF, the disposition line with the name, a blank line, and the
    ''' value; then CRLF, "--B", CRLF, the disposition with the filename, the Content-Type line, a
    ''' blank line, and the raw file bytes; finally CRLF, "--B--", CRLF.
    ''' </summary>
    Private Shared Function GetMultipartFormData(ByVal postParameters As Dictionary(Of String, Object), ByVal boundary As String) As Byte()
        Dim formDataStream As Stream = New MemoryStream()
        Dim needsCLRF As Boolean = False

        For Each param As KeyValuePair(Of String, Object) In postParameters
            ' Thanks to feedback from commenters, add a CRLF to allow multiple parameters to be added.
            ' Skip it on the first parameter, add it to subsequent parameters.
            If needsCLRF Then
                ' The CRLF before each part after the first ends the previous part's content,
                ' which is written without a trailing newline.
                formDataStream.Write(textEncoding.GetBytes(vbCrLf), 0, textEncoding.GetByteCount(vbCrLf))
            End If

            needsCLRF = True

            If TypeOf param.Value Is FileParameter Then
                ' The filename falls back to the form key and the content type to
                ' application/octet-stream when the FileParameter leaves them Nothing.
                Dim fileToUpload As FileParameter = DirectCast(param.Value, FileParameter)
                ' Add just the first part of this param, since we will write the file data directly to the Stream
                Dim header As String = $"--{boundary}{vbCrLf}Content-Disposition: form-data; name=""{param.Key}""; filename=""{If(fileToUpload.FileName, param.Key)}""{vbCrLf}Content-Type: {If(fileToUpload.ContentType, "application/octet-stream")}{vbCrLf}{vbCrLf}"

                ' Only the part header is text-encoded; the file bytes follow unchanged, so binary
                ' content is not altered by UTF-8 conversion.
                formDataStream.Write(textEncoding.GetBytes(header), 0, textEncoding.GetByteCount(header))

                ' Write the file data directly to the Stream, rather than serializing it to a string.
                formDataStream.Write(fileToUpload.File, 0, fileToUpload.File.Length)
            Else
                ' Non-file values are turned into text by interpolation, i.e. their ToString
                ' output.
                Dim footer As String = $"--{boundary}{vbCrLf}Content-Disposition: form-data; name=""{param.Key}""{vbCrLf}{vbCrLf}{param.Value}"
                formDataStream.Write(textEncoding.GetBytes(footer), 0, textEncoding.GetByteCount(footer))
            End If
        Next

        ' Add the end of the request.  Start with a newline
        Dim footerData As String = vbCrLf & "--" & boundary & "--" & vbCrLf
        ' The closing boundary with two trailing dashes marks the end of the body; it also
        ' supplies the final part's terminating CRLF.
        formDataStream.Write(textEncoding.GetBytes(footerData), 0, textEncoding.GetByteCount(footerData))

        ' Dump the Stream into a byte[]
        formDataStream.Position = 0
        ' VB array bounds are inclusive, so Length - 1 gives an array exactly as long as the
        ' stream; a length of 100 gives indices 0 through 99.
        Dim formData As Byte() = New Byte(formDataStream.Length - 1) {}
        formDataStream.Read(formData, 0, formData.Length)
        formDataStream.Close()

        Return formData
    End Function

    ''' <summary>
    ''' Posts the collection as a URL-encoded body such as "x=1&amp;y=a%26b" (spaces become "+"). A
    ''' key added several times yields its values joined with commas by the collection's indexer
    ''' before encoding. An empty collection sends the POST with no body written.
    ''' </summary>
    Public Function PostRentManagerFormData(ByVal RestURL As String, ByVal APIToken As String, ByVal Query As String, ByVal PostDataAsParameters As NameValueCollection) As RMAPIResponse
        Dim RestResponse As HttpWebResponse = Nothing
        Dim responseFromServer As String
        Dim Results As New RMAPIResponse
        Dim request As HttpWebRequest = WebRequest.Create(RestURL & Query)

        'Write the Parameters
        Dim ParameterPostData As New StringBuilder()
        For Each key As String In PostDataAsParameters.Keys
            ParameterPostData.AppendFormat("{0}={1}&", WebUtility.UrlEncode(key), WebUtility.UrlEncode(PostDataAsParameters(key)))
        Next

        request.Method = PostMethod

        SplitApiToken(APIToken).PopulateWebRequestHeader(request)

        ' Trimming one character removes the final "&" added after the last pair; the check keeps
        ' an empty builder from going negative.
        If ParameterPostData.Length > 0 Then
            ' Remove the trailing ampersand
            ParameterPostData.Length -= 1

            Using stream As StreamWriter = New StreamWriter(request.GetRequestStream())
                stream.Write(ParameterPostData.ToString())
            End Using
        End If

        ' Error responses are read like successes; with no response, ReturnData is empty and
        ' HttpStatus stays unset.
        Try
            RestResponse = request.GetResponse()
        Catch ex As WebException
            RestResponse = CType(ex.Response, HttpWebResponse)

        End Try

        If Not IsNothing(RestResponse) Then
            Dim stream As Stream = RestResponse.GetResponseStream
            Dim sr As New StreamReader(stream)
            responseFromServer = sr.ReadToEnd

            stream.Close()
            sr.Close()
        Else
            responseFromServer = String.Empty
        End If
        If RestResponse IsNot Nothing Then Results.HttpStatus = RestResponse.StatusCode
        Results.ReturnData = responseFromServer
        If RestResponse IsNot Nothing Then RestResponse.Close()

        request = Nothing
        Return Results
    End Function

    'This will be used to call a API Enumeration values store within DataSource.
    Public Function GetEnumerationValues(ByVal RestURL As String,
                                         ByVal APIToken As String,
            RentManagerEnumeration As RentManagerEnumerations) As PFDataResponse

        ' Requests the named enumeration, e.g. eProspectStatus gives
        ' "/APIInformation/EnumerationValues?name=eProspectStatus". The single-call GET result is
        ' passed to ProcessRMAPIError, and returnData carries whatever it sets.
        Dim returnData As New PFDataResponse
        Dim dtEnumValues As New DataTable
        Dim Query As String = "/APIInformation/EnumerationValues?name=" & RentManagerEnumeration.ToString
        Dim ResponseFromRentManager = GetRentManagerData(RestURL, APIToken, Query)

        returnData.ProcessRMAPIError(ResponseFromRentManager, False)

        Return returnData
    End Function

    ''' <summary>
    ''' Member names are sent verbatim through ToString, so renaming a member changes the query
    ''' sent.
    ''' </summary>
    Public Enum RentManagerEnumerations
        eProspectStatus
        eOwnerStatus
    End Enum

    ''' <summary>
    ''' Explicit and implicit values: Unassociated is -1, NotSet 0, EntityTypeTenant 1, and so on up
    ''' to EntityTypeContact 8; inserting a member shifts every value after it.
    ''' </summary>
    Public Enum EntityType
        Unassociated = -1
        NotSet
        EntityTypeTenant
        EntityTypeProspect
        EntityTypeProperty
        EntityTypeUnit
        EntityTypeUnitType
        EntityTypeVendor
        EntityTypeOwner
        EntityTypeContact
    End Enum

    ''' <summary>
    ''' Serialized by Newtonsoft.Json as the POST body in the paging POST method, which overwrites
    ''' PageNumber and PageSize on each pass.
    ''' </summary>
    Public Class GetOptionsModel
        Public Property Embeds As String
        Public Property Fields As String
        Public Property OrderingOptions As String
        Public Property FilterExpression As String
        Public Property Filters As String
        Public Property PageNumber As Integer
        Public Property PageSize As Integer
    End Class

    ''' <summary>
    ''' One file part for GetMultipartFormData; File must not be Nothing, because its Length is read
    ''' when writing.
    ''' </summary>
    Public Class FileParameter
        Public Property File As Byte()

        Public Property FileName As String
        Public Property ContentType As String
    End Class

    ''' <summary>
    ''' Async version of the local download. Here OuterWebClient is ByVal but is still disposed by
    ''' the Using block. A final catch-all also turns token parse errors and invalid URIs into a
    ''' non-zero ReturnCode instead of throwing.
    ''' </summary>
    Public Async Function CreateLocalFileFromRentManagerUrlAsync(ByVal FileURL As String, ByVal LocalFilePath As String, ByVal APIToken As String, Optional ByVal OuterWebClient As WebClient = Nothing, Optional ByVal logger As ILogger = Nothing) As Task(Of PFDataResponse)

        logger = If(logger, NullLogger.Instance)

        Dim returnData As New PFDataResponse

        Using WebClient As WebClient = If(OuterWebClient, New WebClient)
            Try
                Dim SplitToken = SplitApiToken(APIToken)

                ' As in the synchronous method, headers are added only when the token header is
                ' not already present on the client.
                If WebClient IsNot Nothing _
                    AndAlso Not WebClient.Headers.AllKeys.Contains(SplitToken.TokenHeaderParamName) Then

                    SplitToken.PopulateWebClientHeader(WebClient)

                End If

                ' New Uri throws for a relative or malformed FileURL; that exception is caught by
                ' the general handler below.
                Await WebClient.DownloadFileTaskAsync(New Uri(FileURL), LocalFilePath)

                returnData.ReturnCode = 0

            Catch exw As WebException
                logger.LogError(exw, "Z1) WebException occurred trying to fetch file in CreateLocalFileFromRentManagerUrlAsync.")
                logger.LogInformation($"Z1) FileURL: {FileURL}")
                logger.LogInformation($"Z1) LocalFilePath: {LocalFilePath}")
                logger.LogInformation($"Z1) APIToken has no value?: {String.IsNullOrEmpty(APIToken)}")

                returnData.ReturnCode = exw.HResult
                returnData.ErrorMessage = exw.Message

                ' A server error response supplies the status code, and its body replaces the
                ' exception message.
                Dim HttpResp As HttpWebResponse = exw.Response
                If HttpResp IsNot Nothing Then

                    returnData.HttpStatus = HttpResp.StatusCode

                    Dim outString As String = (New StreamReader(HttpResp.GetResponseStream)).ReadToEnd
                    returnData.ErrorMessage = outString
                End If

                ' Same writable-directory diagnostic as the synchronous method; it only logs.
                Try
                    Dim dirName As String = System.IO.Path.GetDirectoryName(LocalFilePath)
                    logger.LogInformation($"Z1) Out Directory: @[{dirName}].")
                    logger.LogInformation($"Z1) Path Exists?: {System.IO.Directory.Exists(dirName)}.")

                    Dim logTestFileName As String = Guid.NewGuid.ToString
                    Dim logTestFilePath As String = System.IO.Path.Combine(dirName, logTestFileName)
                    Try
                        System.IO.File.WriteAllText(logTestFilePath, DateTime.UtcNow.ToLongDateString)

                        logger.LogInformation("Writing file to Out Directory test: Passed")
                    Catch exDir As Exception
                        logger.LogInformation("Writing file to Out Directory test: Failed")
                        logger.LogError(exDir, "Z1) Exception occurred attempting to write a temp file in Out Directory.")
                    Finally
                        Try
                            System.IO.File.Delete(logTestFilePath)
                        Catch exDel As Exception
                            logger.LogError(exDel, "Z1) Exception deleting temp file created in Out Directory.")
                        End Try
                    End Try

                Catch exp As Exception
                    logger.LogError(exp, "Z1) Exception testing paths in CreateLocalFileFromRentManagerUrl.")
                    '' io problem?
                    '' permissions?
                End Try

            Catch exh As HttpRequestException
                logger.LogError(exh, "Z1B) HttpRequestException occurred trying to fetch file in CreateLocalFileFromRentManagerUrl.")
                logger.LogInformation($"Z1B) FileURL: {FileURL}")
                logger.LogInformation($"Z1B) LocalFilePath: {LocalFilePath}")
                logger.LogInformation($"Z1B) APIToken has no value?: {String.IsNullOrEmpty(APIToken)}")
                returnData.ReturnCode = exh.HResult
                returnData.ErrorMessage = exh.Message

            Catch ex As Exception
                logger.LogError(ex, "Z1C) Exception occurred trying to fetch file in CreateLocalFileFromRentManagerUrl.")
                logger.LogInformation($"Z1C) FileURL: {FileURL}")
                logger.LogInformation($"Z1C) LocalFilePath: {LocalFilePath}")
                logger.LogInformation($"Z1C) APIToken has no value?: {String.IsNullOrEmpty(APIToken)}")
                returnData.ReturnCode = ex.HResult
                returnData.ErrorMessage = ex.Message

            End Try

        End Using

        Return returnData

    End Function

    ''' <summary>
    ''' Streams the download straight into the blob service without touching local disk. The
    ''' supplied client is disposed by the Using block. Every exception, including token parse
    ''' errors and save failures, is caught and reported as ReturnCode and ErrorMessage.
    ''' </summary>
    Public Async Function CreateAzureBlobFromRentManagerUrlAsync(ByVal blobService As IBlobService, ByVal FileURL As String, ByVal azureFileDef As AzureFileDefinition, ByVal APIToken As String, Optional ByVal OuterWebClient As WebClient = Nothing, Optional ByVal logger As ILogger = Nothing) As Task(Of PFDataResponse)

        logger = If(logger, NullLogger.Instance)

        Dim returnData As New PFDataResponse

        Using WebClient As WebClient = If(OuterWebClient, New WebClient)
            Try
                Dim SplitToken = SplitApiToken(APIToken)

                If WebClient IsNot Nothing _
                    AndAlso Not WebClient.Headers.AllKeys.Contains(SplitToken.TokenHeaderParamName) Then

                    SplitToken.PopulateWebClientHeader(WebClient)

                End If

                ' The response stream stays open until SaveAsync completes and is disposed
                ' afterwards, so the blob service reads it while the download is in progress.
                Using responseStream As System.IO.Stream = Await WebClient.OpenReadTaskAsync(New Uri(FileURL))

                    Await blobService.SaveAsync(
                        New SaveBlobStreamRequest(responseStream, azureFileDef),
                        Threading.CancellationToken.None)

                End Using

                returnData.ReturnCode = 0

            Catch exw As WebException
                logger.LogError(exw, "B1) WebException occurred trying to fetch file in CreateLocalFileFromRentManagerUrlAsync.")
                logger.LogInformation($"B1) FileURL: {FileURL}")
                logger.LogInformation($"B1) AzureFileDef: {azureFileDef}")
                logger.LogInformation($"B1) APIToken has no value?: {String.IsNullOrEmpty(APIToken)}")

                returnData.ReturnCode = exw.HResult
                returnData.ErrorMessage = exw.Message

                ' As in the download methods, an HTTP error response supplies the status, and its
                ' body replaces the exception message.
                Dim HttpResp As HttpWebResponse = exw.Response
                If HttpResp IsNot Nothing Then

                    returnData.HttpStatus = HttpResp.StatusCode

                    Dim outString As String = (New StreamReader(HttpResp.GetResponseStream)).ReadToEnd
                    returnData.ErrorMessage = outString
                End If

            Catch exh As HttpRequestException
                logger.LogError(exh, "B1B) HttpRequestException occurred trying to fetch file in CreateLocalFileFromRentManagerUrl.")
                logger.LogInformation($"B1B) FileURL: {FileURL}")
                logger.LogInformation($"B1B) AzureFileDef: {azureFileDef}")
                logger.LogInformation($"B1B) APIToken has no value?: {String.IsNullOrEmpty(APIToken)}")
                returnData.ReturnCode = exh.HResult
                returnData.ErrorMessage = exh.Message

            Catch ex As Exception
                logger.LogError(ex, "B1C) Exception occurred trying to fetch file in CreateLocalFileFromRentManagerUrl.")
                logger.LogInformation($"B1C) FileURL: {FileURL}")
                logger.LogInformation($"B1C) AzureFileDef: {azureFileDef}")
                logger.LogInformation($"B1C) APIToken has no value?: {String.IsNullOrEmpty(APIToken)}")
                returnData.ReturnCode = ex.HResult
                returnData.ErrorMessage = ex.Message

            End Try

        End Using

        Return returnData

    End Function

    ''' <summary>
    ''' HttpClient-based counterpart of AuthorizeUser. The relative authentication path replaces the
    ''' BaseAddress path in the same way. Any non-success status returns an empty string, but
    ''' network failures propagate because nothing is caught here.
    ''' </summary>
    Public Async Function AuthorizeUserAsync(ByVal RestURL As String, ByVal uam As RentManagerUserAuthorizationModel) As Task(Of String)
        Dim token As String = String.Empty
        Dim RestResponse As HttpResponseMessage

        Dim client As New HttpClient With {
                .BaseAddress = New Uri(RestURL)
            }
        ' Asks for a JSON response, matching the Accept header set in the synchronous method.
        client.DefaultRequestHeaders.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue(JsonHeaderValue))

        RestResponse = Await client.PostAsJsonAsync(Of RentManagerUserAuthorizationModel)(AuthenticationRequestUri, uam)

        ' IsSuccessStatusCode accepts any 2xx status, unlike the synchronous method, which
        ' requires exactly 200.
        If RestResponse.IsSuccessStatusCode Then
            ' Strips the JSON string quotes around the token, as in the synchronous method.
            token = RestResponse.Content.ReadAsStringAsync.Result.Trim(""""c)
        Else
            token = String.Empty
        End If

        Return token
    End Function

End Class
