' Models one Click2Mail mailing job for XML serialization and wraps the service's REST endpoints
' that create, price, submit, inspect, proof, cancel and delete jobs. Each endpoint method builds
' a form body or query string and sends it through a new Click2MailAPIHelper with the caller's
' base URL and auth string. It then passes the raw RMAPIResponse to
' PFDataResponse.ProcessC2MAPIError before returning. The job-listing methods go further: they
' deserialize the returned XML into project or job objects and flatten the jobs into a DataTable.
' CreateJobsDatatable defines that table's columns and PopulateJobsDatatable fills its rows. The
' methods work only on their arguments and never read or write the instance's own properties, and
' each Async method repeats the request building of its synchronous twin.
Imports System.Xml
Imports System.Xml.Serialization

Namespace C2MJob
    ''' <summary>
    ''' Serves two roles: it is the XML shape of a single job, of a job list held in jobList, and of
    ''' the status and description fields a reply carries, and it also hosts the endpoint methods.
    ''' </summary>
    Public Class job


        Public Property id As Integer
        Public Property project As String


        'tracking type can be sent. Valid values are NO - for no tracking, IMB - for Intelligent Mail Barcode and IMPB - for Intelligent Mail Package Barcode
        Public Property trackingType As String
        ''' <summary>
        ''' Per-piece tracking entries. PopulateJobsDatatable reads only the first entry's status,
        ''' dateTime and barCode.
        ''' </summary>
        Public Property tracking As List(Of mailPiece)
        'unique Click2Mail confirmation number
        Public Property invoice As String
        'Job Status.
        '0 - draft. Job not yet submitted, 
        '1 - Job Submitted. Job will never stay in this state as Click2Mail upload process is triggered immediately.
        '2 - document file in process. Click2Mail is uploading and validating document file.
        '3 - document upload succeeded. Waiting to receive address file 
        '4 - address file in process. Click2Mail is uploading and validating address file.
        '5 - address upload succeeded
        '6 - address enclosure  is set for addresses.
        '7 - proof is generated for document and address list.
        '8 - CAS
        '9 - All the pieces (including addresses and enclosure) are submitted and ready for mail production at Production partner center
        '10 - All the pieces (including addresses and enclosure) are printed and waiting to be dropped-off at USPS processing Center. This status is displayed one day before mailing date
        '11 - All pieces dropped off at USPS Processing Center
        '20 - Some pieces have encountered errors during processing at USPS center and may need to be replaced and resubmitted.
        '50 - Cancelled. Job is cancelled as submitted by user. 
        '99 - Incomplete. Contact Technical Support
        Public Property jobStatus As String
        'date job status was updated
        Public Property dateUpdated As Date
        'product name.
        Public Property product As String
        'Document Name
        Public Property document As String
        'Address List name
        Public Property addressList As String
        'Document class to get cost estimate
        Public Property documentClass As String
        'layout of mail piece. Valid values are Letter, Postcard, Check, Booklet.
        Public Property layout As String
        'Mailing speed. Pass Standard or Expedite
        Public Property productionTime As String
        'Mailing envelope. Pass #10SingleWindow, #10Double Window, or Flat6x9
        Public Property envelope As String
        'Print Quality and planned delivery. Valid values are BW or Color
        Public Property color As String
        'paper type . 24# and Premium
        Public Property paperType As String
        'print process. Valid values for simplex (one side) or duplex (both sides) are Printing One side or Printing Two Sides
        Public Property printOption As String
        'USPS Mail class. Valid values are First Class, Standard
        Public Property mailClass As String

        'Document ID associated with the job
        Public Property jobDocumentId As Integer

        'Address List ID associated with the job
        Public Property jobAddressId As Integer

        'Address Mapping Id associated for the job if available. If address file is mapped to a different already uploaded file format, 
        'provide the addressMappingId corresponding to this MappedId.
        Public Property addressMappingId As Integer

        'date and time when the job was submitted in RFC3339 format - YYYY-MM-DDTHH:MM:SS
        <XmlIgnore()>
        Public Property submittedDate As Date?
        ''' <summary>
        ''' The serializer reads and writes this string under the element name submittedDate, and
        ''' the typed nullable property above is marked XmlIgnore. Conversion therefore happens
        ''' here: a value of Nothing writes no element, and text that TryParse rejects sets the date
        ''' to Nothing.
        ''' </summary>
        <XmlElement(ElementName:="submittedDate")>
        Public Property XMLsubmittedDate As String
            Get
                If submittedDate.HasValue Then
                    ' RoundtripKind writes whatever Kind the value carries. Values set by the
                    ' setter below have Kind Unspecified, so they are written back with no offset
                    ' suffix.
                    Return XmlConvert.ToString(submittedDate.Value, XmlDateTimeSerializationMode.RoundtripKind)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As String)
                Dim submd As DateTimeOffset
                ' DateTimeOffset.TryParse accepts an offset in the text, but .DateTime keeps only
                ' the clock part. For example, text ending in +02:00 is stored at that same clock
                ' time with Kind Unspecified, and the offset is lost.
                If DateTimeOffset.TryParse(value, submd) Then
                    submittedDate = submd.DateTime
                Else
                    submittedDate = Nothing
                End If
            End Set

        End Property

        'Date when the job was completed
        <XmlIgnore()>
        Public Property completedDate As Date?

        ''' <summary>
        ''' Same string wrapper pattern as XMLsubmittedDate, applied to completedDate.
        ''' </summary>
        <XmlElement(ElementName:="completedDate")>
        Public Property XMLcompletedDate As String
            Get
                If completedDate.HasValue Then
                    ' Unlike the other two date wrappers, this one uses Local mode. That mode
                    ' treats an Unspecified value as local time and appends the machine's current
                    ' offset when writing.
                    Return XmlConvert.ToString(completedDate.Value, XmlDateTimeSerializationMode.Local)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As String)
                Dim compld As DateTimeOffset
                ' Parsing mirrors the submittedDate setter: the offset is discarded, and Nothing
                ' or unparseable text clears the date.
                If DateTimeOffset.TryParse(value, compld) Then
                    completedDate = compld.DateTime
                Else
                    completedDate = Nothing
                End If
            End Set
        End Property

        'mailing date
        <XmlIgnore()>
        Public Property mailingDate As Date?

        <XmlElement(ElementName:="mailingDate")>
        Public Property XMLmailingDate As String
            Get
                If mailingDate.HasValue Then
                    Return XmlConvert.ToString(mailingDate.Value, XmlDateTimeSerializationMode.RoundtripKind)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As String)
                Dim maild As DateTimeOffset
                If DateTimeOffset.TryParse(value, maild) Then
                    mailingDate = maild.DateTime
                Else
                    mailingDate = Nothing
                End If
            End Set
        End Property

        'number of pieces
        Public Property noOfPieces As Integer

        'status of the requested resource.
        Public Property status As Integer

        'textual description of the message
        Public Property description As String

        ''' <summary>
        ''' Filled when the reply XML is a list of jobs. GetJobsForClient and its async twin
        ''' deserialize such a reply as a job and flatten this list into table rows.
        ''' </summary>
        Public Property jobList As List(Of job)

        Public Property statusUrl As String
        Public Property cost As Decimal

        ''' <summary>
        ''' CreateJob and CreateJobAsync send the caller's ClientID as the appSignature form field.
        ''' </summary>
        Public Property appSignature As String


        ''' <summary>
        ''' Members take implicit values: UserCredit is 0, each next member is one higher, and
        ''' GooglePay is 5.
        ''' </summary>
        Enum BillingTypes As Integer
            'The user account is billed to user credit using AddCreditAPI
            UserCredit
            'The platform application immediately bills user credit card and redeemes user credit . 
            'This mode is not recommended for platform applications because users using API based applications will not have provision to enter credit card info from application.
            CreditCard
            'This is for offline invoicing using checks, POs and other methods. This mode is recommended for Enterprise users. Contact Customer Support to enable for your account.
            Invoice
            ACH
            ApplePay
            GooglePay

        End Enum

        ''' <summary>
        ''' Maps a billing type to display text. Any integer cast to BillingTypes outside 0 through
        ''' 5 falls through to UNKNOWN.
        ''' </summary>
        Private Function BillingTypeEnumAsString(ByVal BillingType As BillingTypes) As String

            Select Case BillingType
                Case BillingTypes.UserCredit
                    Return "User Credit"

                Case BillingTypes.CreditCard
                    Return "Credit Card"

                Case BillingTypes.Invoice
                    Return "Invoice"

                Case BillingTypes.ACH
                    Return "ACH"

                Case BillingTypes.ApplePay
                    Return "Apple Pay"

                Case BillingTypes.GooglePay
                    Return "Google Pay"

                Case Else
                    Return "UNKNOWN"

            End Select

        End Function

        ''' <summary>
        ''' Creates a job by posting form data to /jobs. The print options are added first, then the
        ''' optional enclosure, then the document, address list, project, return address and
        ''' application signature. The reply is not inspected here and is returned as the
        ''' PFDataResponse built from it.
        ''' </summary>
        Public Function CreateJob(RestURL As String, AuthInfo As String, DocumentClass As String, Layout As String,
                                ProductionTime As String, Envelope As String, Color As String, PaperType As String,
                                PrintOption As String, MailClass As String, DocumentID As Integer, AddressID As Integer,
                                ProjectID As Integer, ReturnName As String, ReturnOrganization As String, ReturnAddress1 As String,
                                ReturnAddress2 As String, ReturnCity As String, ReturnState As String, ReturnZIP As String,
                                ClientID As Integer, Optional Enclosure As String = Nothing) As PFDataResponse

            Dim PFDataResp As New PFDataResponse()

            Dim requestBody = New Specialized.NameValueCollection From {
                    {"documentClass", DocumentClass},
                    {"layout", Layout},
                    {"productionTime", ProductionTime},
                    {"envelope", Envelope},
                    {"color", Color},
                    {"paperType", PaperType},
                    {"printOption", PrintOption},
                    {"mailClass", MailClass}
            }

            ' The enclosure is sent only when it has text, so both Nothing and an empty string
            ' leave the field out of the body.
            If Not String.IsNullOrEmpty(Enclosure) Then
                requestBody.Add("enclosure", Enclosure)
            End If

            ' NameValueCollection.Add takes strings, so each integer ID is converted to its
            ' decimal text; an ID of 1234 goes out as 1234.
            requestBody.Add("documentId", DocumentID)
            requestBody.Add("addressId", AddressID)
            requestBody.Add("projectId", ProjectID)
            requestBody.Add("rtnName", ReturnName)
            requestBody.Add("rtnOrganization", ReturnOrganization)
            requestBody.Add("rtnaddress1", ReturnAddress1)
            requestBody.Add("rtnaddress2", ReturnAddress2)
            requestBody.Add("rtnCity", ReturnCity)
            requestBody.Add("rtnState", ReturnState)
            requestBody.Add("rtnZip", ReturnZIP)
            ' The client ID becomes the job's appSignature. GetJobsForClient later asks for jobs
            ' by the same number through the appid parameter.
            requestBody.Add("appSignature", ClientID.ToString())

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.PostClick2MailFormData(RestURL, AuthInfo, "/jobs", requestBody)

            ' ProcessC2MAPIError fills the response object from the raw reply. Callers such as the
            ' listing methods then read ReturnCode, where 0 counts as success, and
            ' ReturnDataAsXML.
            PFDataResp.ProcessC2MAPIError(APIResponse)

            CreateJob = PFDataResp

        End Function

        ''' <summary>
        ''' Removes a job by calling the helper's DeleteClick2MailData on /jobs/{id}/delete, with
        ''' the job ID written as plain decimal text in the path.
        ''' </summary>
        Public Function DeleteJob(RestURL As String, AuthInfo As String, JobID As Integer) As PFDataResponse

            Dim PFDataResp As New PFDataResponse

            'specified job must be in draft mode

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.DeleteClick2MailData(RestURL, AuthInfo, "/jobs/" & JobID.ToString() & "/delete")

            PFDataResp.ProcessC2MAPIError(APIResponse)

            Return PFDataResp

        End Function

        ''' <summary>
        ''' Uses the same helper call as DeleteJob; only the path differs, ending in /cancel instead
        ''' of /delete.
        ''' </summary>
        Public Function CancelJob(RestURL As String, AuthInfo As String, JobID As Integer) As PFDataResponse

            Dim PFDataResp As New PFDataResponse

            Dim Click2MailAPIHelper As New Click2MailAPIHelper

            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.DeleteClick2MailData(RestURL, AuthInfo, "/jobs/" & JobID.ToString() & "/cancel")

            PFDataResp.ProcessC2MAPIError(APIResponse)

            CancelJob = PFDataResp

        End Function

        ''' <summary>
        ''' Submits a job for production by posting billingType as the only form field to
        ''' /jobs/{id}/submit. BillingType is sent exactly as given, with no mapping from the
        ''' BillingTypes enum.
        ''' </summary>
        Public Function SubmitJob(ByVal RestURL As String, ByVal AuthInfo As String, ByVal JobID As Integer, ByVal BillingType As String) As PFDataResponse

            Dim PFDataResp As New PFDataResponse

            Dim costEstimate = New Specialized.NameValueCollection From {
                    {"billingType", BillingType}
                }

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.PostClick2MailFormData(RestURL, AuthInfo, "/jobs/" & JobID.ToString() & "/submit", costEstimate)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            Return PFDataResp

        End Function

        ''' <summary>
        ''' Prices a mailing without creating a job. Every option is sent as a query parameter on a
        ''' GET to /costEstimate/, and the quantities and page count describe the planned run.
        ''' </summary>
        Public Function GetCostEstimate(ByVal RestURL As String, ByVal AuthInfo As String, ByVal DocumentClass As String,
                                        ByVal Layout As String, ByVal ProductionTime As String, ByVal Envelope As String,
                                        ByVal Color As String, ByVal PaperType As String, ByVal PrintOption As String,
                                        ByVal MailClass As String, ByVal Quantity As Integer, ByVal NonStandardQuantity As Integer,
                                        ByVal InternationalQuantity As Integer, ByVal NumberOfPages As Integer,
                                        ByVal PaymentType As String, Optional ByVal IncludeEnclosure As Boolean = False, Optional ByVal Enclosure As String = Nothing) As PFDataResponse

            Dim PFDataResp As New PFDataResponse

            ' Each value is URL-encoded so that spaces and signs in option text survive the query
            ' string. For example, #10Double Window becomes %2310Double+Window, because
            ' WebUtility.UrlEncode turns # into %23 and a space into +. The integer counts are
            ' encoded too, although their text needs no escaping.
            Dim requestSuffix As String = "?documentClass=" & Net.WebUtility.UrlEncode(DocumentClass) &
                "&layout=" & Net.WebUtility.UrlEncode(Layout) &
                "&productionTime=" & Net.WebUtility.UrlEncode(ProductionTime) &
                "&envelope=" & Net.WebUtility.UrlEncode(Envelope) &
                "&color=" & Net.WebUtility.UrlEncode(Color) &
                "&paperType=" & Net.WebUtility.UrlEncode(PaperType) &
                "&printOption=" & Net.WebUtility.UrlEncode(PrintOption) &
                "&mailClass=" & Net.WebUtility.UrlEncode(MailClass) &
                "&quantity=" & Net.WebUtility.UrlEncode(Quantity.ToString()) &
                "&nonStandardQuantity=" & Net.WebUtility.UrlEncode(NonStandardQuantity.ToString()) &
                "&internationalQuantity=" & Net.WebUtility.UrlEncode(InternationalQuantity.ToString()) &
                "&numberOfPages=" & Net.WebUtility.UrlEncode(NumberOfPages.ToString()) &
                "&paymentType=" & Net.WebUtility.UrlEncode(PaymentType)

            ' The enclosure is added only when IncludeEnclosure is True. If Enclosure is left as
            ' Nothing, UrlEncode returns Nothing and the query ends with an empty enclosure=
            ' parameter.
            If IncludeEnclosure Then requestSuffix += "&enclosure=" & Net.WebUtility.UrlEncode(Enclosure)

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            ' The suffix already starts with ?, so the requested path is
            ' /costEstimate/?documentClass=..., keeping the slash before the query.
            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.GetClick2MailData(RestURL, AuthInfo, "/costEstimate/" & requestSuffix)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            GetCostEstimate = PFDataResp

        End Function

        ''' <summary>
        ''' Returns all jobs of a named project as rows in the table layout from
        ''' CreateJobsDatatable. On an error reply or empty XML, the table comes back with its
        ''' columns but no rows.
        ''' </summary>
        Public Function GetJobsForProject(ByVal RestURL As String, ByVal AuthInfo As String, ByVal ProjectName As String,
                                          Optional ByVal NumberOfJobs As Integer = -1, Optional ByVal OffSet As Integer = 0) As DataTable

            Dim PFDataResp As New PFDataResponse
            Dim requestSuffix As String

            requestSuffix = "?projectName=" & ProjectName

            ' Paging is sent only for a positive NumberOfJobs, and offset only inside that branch.
            ' With 25 and 50 the query gains &numberOfJobs=25&offset=50. With the default -1
            ' neither is sent, even if OffSet is positive.
            If NumberOfJobs > 0 Then
                requestSuffix += "&numberOfJobs=" & NumberOfJobs.ToString()
                If OffSet > 0 Then
                    requestSuffix += "&offset=" & OffSet.ToString()
                End If
            End If

            'GET /projects/jobs (Get all jobs for a project)
            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.GetClick2MailData(RestURL, AuthInfo, "/projects/jobs" & requestSuffix)

            PFDataResp.ProcessC2MAPIError(APIResponse)
            ' The table is created before the reply is checked, so callers get the same columns
            ' whether or not any rows are added.
            Dim dt As DataTable = job.CreateJobsDatatable()

            If (PFDataResp.ReturnCode = 0 And Not String.IsNullOrEmpty(PFDataResp.ReturnDataAsXML)) Then

                Dim XMLObj = New XMLHelper()
                Dim C2MProject As New project()
                Dim strHelper As New StringHelper()

                ' A project reply is read into a project object, and its jobs list supplies the
                ' rows.
                C2MProject = XMLObj.Deserialize(Of project)(PFDataResp.ReturnDataAsXML)

                PopulateJobsDatatable(C2MProject.jobs, dt)

            End If

            GetJobsForProject = dt


        End Function

        ''' <summary>
        ''' Returns jobs tagged with the caller's application signature between two dates, in the
        ''' same table layout as GetJobsForProject.
        ''' </summary>
        Public Function GetJobsForClient(RestURL As String, AuthInfo As String, ClientID As Integer, StartDate As Date, EndDate As Date,
                                         Optional NumberOfJobs As Integer = -1, Optional OffSet As Integer = 0, Optional IgnoreTrackingData As Boolean = False) As DataTable

            'GET /jobs/appSignature ( Get jobs for given appSignature)

            Dim PFDataResp As New PFDataResponse
            Dim requestSuffix As String

            ' Boolean.ToString yields True or False, which ToLower turns into true or false. Both
            ' dates are sent as year-month-day text with no time part, so any time of day on
            ' StartDate or EndDate is dropped.
            requestSuffix = "?appid=" & ClientID.ToString() & "&ignoreTrackingData=" & IgnoreTrackingData.ToString().ToLower() &
                "&startDate=" & StartDate.ToString("yyyy-MM-dd") &
                "&endDate=" & EndDate.ToString("yyyy-MM-dd")

            ' The same paging rule as GetJobsForProject applies: offset is sent only when a
            ' positive NumberOfJobs is sent too.
            If NumberOfJobs > 0 Then
                requestSuffix += "&numberOfJobs=" & NumberOfJobs.ToString()
                If OffSet > 0 Then
                    requestSuffix += "&offset=" & OffSet.ToString()
                End If
            End If

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.GetClick2MailData(RestURL, AuthInfo, "/jobs/appSignature" & requestSuffix)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            Dim dt As DataTable = job.CreateJobsDatatable()

            If (PFDataResp.ReturnCode = 0 And Not String.IsNullOrEmpty(PFDataResp.ReturnDataAsXML)) Then

                Dim XMLObj = New XMLHelper()
                Dim C2MJob As New job()
                Dim strHelper As New StringHelper()

                ' Unlike the project listing, this reply is read as a job object whose jobList
                ' holds the entries.
                C2MJob = XMLObj.Deserialize(Of job)(PFDataResp.ReturnDataAsXML)

                PopulateJobsDatatable(C2MJob.jobList, dt)

            End If

            GetJobsForClient = dt

        End Function

        ''' <summary>
        ''' Fetches the cost of an existing job from /jobs/{id}/cost. details is sent as the
        ''' lower-case text true or false, and paymentType is URL-encoded in the same way as the
        ''' estimate options.
        ''' </summary>
        Public Function GetJobCost(ByVal RestURL As String, ByVal AuthInfo As String, ByVal JobID As Integer,
                                    ByVal PaymentType As String, Optional ByVal GetDetails As Boolean = False) As PFDataResponse

            Dim PFDataResp As New PFDataResponse

            Dim requestSuffix As String = "?details=" & Net.WebUtility.UrlEncode(GetDetails.ToString().ToLower()) & "&paymentType=" & Net.WebUtility.UrlEncode(PaymentType)

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.GetClick2MailData(RestURL, AuthInfo, "/jobs/" & JobID.ToString() & "/cost" & requestSuffix)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            GetJobCost = PFDataResp

        End Function

        ''' <summary>
        ''' Fetches one job's record from /jobs/info/{id}. GetJobAddressList relies on this reply's
        ''' XML deserializing as a job.
        ''' </summary>
        Public Function GetJobInfo(RestURL As String, AuthInfo As String, JobID As Integer) As PFDataResponse

            Dim PFDataResp As New PFDataResponse

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.GetClick2MailData(RestURL, AuthInfo, "/jobs/info/" & JobID.ToString())

            PFDataResp.ProcessC2MAPIError(APIResponse)

            GetJobInfo = PFDataResp

        End Function

        Public Function GetJobAddressList(RestURL As String, AuthInfo As String, JobID As Integer) As PFDataResponse

            'Will first need to get list name from job info, then the address info after that, no need to cache the job info call. 
            Dim JobInfoResp As PFDataResponse = GetJobInfo(RestURL, AuthInfo, JobID)

            ' On success, the info XML is read as a job to learn its addressList name. On failure,
            ' the info response is returned unchanged, so the caller sees that call's ReturnCode
            ' and never triggers a second request.
            If JobInfoResp.ReturnCode = 0 Then
                Dim XMLObj As New XMLHelper()
                Dim C2MJob As job = XMLObj.Deserialize(Of job)(JobInfoResp.ReturnDataAsXML)

                'Get the address file for the job. 
                GetJobAddressList = GetAddressList(RestURL, AuthInfo, C2MJob.addressList)
            Else
                GetJobAddressList = JobInfoResp
            End If

        End Function

        ''' <summary>
        ''' Looks up address lists by name through the searchkey parameter, asking for the first
        ''' page of at most 10 lists at offset 0. The reply is therefore a page of lists found by
        ''' that key rather than a single list record.
        ''' </summary>
        Public Function GetAddressList(ByVal RestURL As String, ByVal AuthInfo As String, ByVal AddressListName As String) As PFDataResponse

            Dim PFDataResp As New PFDataResponse

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.GetClick2MailData(RestURL, AuthInfo, "/addressLists?numberOfLists=10&offset=0&searchkey=" & Net.WebUtility.UrlEncode(AddressListName))

            PFDataResp.ProcessC2MAPIError(APIResponse)

            GetAddressList = PFDataResp

        End Function

        ''' <summary>
        ''' Requests a proof for a job by posting an empty body to /jobs/{id}/proof.
        ''' </summary>
        Public Function GetJobProof(ByVal RestURL As String, ByVal AuthInfo As String, ByVal JobID As Integer) As PFDataResponse

            Dim PFDataResp As New PFDataResponse

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Click2MailAPIHelper.PostClick2MailData(RestURL, AuthInfo, "/jobs/" & JobID.ToString() & "/proof", String.Empty)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            GetJobProof = PFDataResp

        End Function
        ''' <summary>
        ''' Appends one row per job to dt. The table must come from CreateJobsDatatable, because
        ''' every column name written here has to exist there. Returns the table's total row count,
        ''' which includes any rows it already held.
        ''' </summary>
        Private Function PopulateJobsDatatable(Jobs As List(Of job), ByRef dt As DataTable) As Integer

            Dim dr As DataRow
            Dim strHelper As New StringHelper()
            ' Reused across iterations. Each TryParse call overwrites it, and it is read only when
            ' that call succeeds, so no value carries over from one job to the next.
            Dim parsedDateTime As DateTime = DateTime.MinValue

            For Each c2mJob As job In Jobs

                dr = dt.NewRow()

                dr("id") = c2mJob.id
                dr("invoice") = c2mJob.invoice
                dr("jobStatus") = c2mJob.jobStatus
                dr("dateUpdated") = c2mJob.dateUpdated
                dr("product") = c2mJob.product
                dr("document") = c2mJob.document
                ' DocumentName and RecipientName are the values stored under the keys Document and
                ' Recipient inside the document string, with ; and = passed to
                ' StringHelper.GetValueForKey as the separators.
                dr("DocumentName") = strHelper.GetValueForKey(c2mJob.document, "Document", ";", "=")
                dr("RecipientName") = strHelper.GetValueForKey(c2mJob.document, "Recipient", ";", "=")
                dr("addressList") = c2mJob.addressList
                dr("layout") = c2mJob.layout
                dr("productionTime") = c2mJob.productionTime
                dr("envelope") = c2mJob.envelope
                dr("color") = c2mJob.color
                dr("paperType") = c2mJob.paperType
                dr("printOption") = c2mJob.printOption
                dr("mailClass") = c2mJob.mailClass
                dr("jobDocumentId") = c2mJob.jobDocumentId
                dr("jobAddressId") = c2mJob.jobAddressId
                dr("addressMappingId") = c2mJob.addressMappingId


                ' A job without a given date leaves DBNull in both the plain column and its UTC
                ' column.
                dr("submittedDate") = If(c2mJob.submittedDate.HasValue, c2mJob.submittedDate, DBNull.Value)
                ' ToUniversalTime treats the Unspecified value from the XML setter as
                ' machine-local time. SpecifyKind then marks the result as UTC, so the
                ' DateTimeOffset conversion gets offset zero. For example, 10:00 on a machine at
                ' UTC-5 becomes 15:00 +00:00.
                dr("submittedDateUTC") = If(c2mJob.submittedDate.HasValue, CType(DateTime.SpecifyKind(c2mJob.submittedDate.Value.ToUniversalTime, DateTimeKind.Utc), DateTimeOffset), DBNull.Value)

                dr("completedDate") = If(c2mJob.completedDate.HasValue, c2mJob.completedDate, DBNull.Value)
                dr("completedDateUTC") = If(c2mJob.completedDate.HasValue, CType(DateTime.SpecifyKind(c2mJob.completedDate.Value.ToUniversalTime, DateTimeKind.Utc), DateTimeOffset), DBNull.Value)

                ' mailingDate has no UTC companion column, so only the value as parsed is stored.
                dr("mailingDate") = If(c2mJob.mailingDate.HasValue, c2mJob.mailingDate, DBNull.Value)
                dr("noOfPieces") = c2mJob.noOfPieces
                dr("trackingType") = c2mJob.trackingType

                ' Status fields come only from the first tracking entry. An empty list skips this
                ' block, and the branch further down may still overwrite what it sets.
                If c2mJob.tracking.Count > 0 Then
                    dr("USPSStatus") = c2mJob.tracking(0).status
                    dr("USPSStatusDateTime") = c2mJob.tracking(0).dateTime
                    ' The tracking time is kept as raw text in USPSStatusDateTime. Only text that
                    ' Date.TryParse accepts also fills the UTC column, converted from
                    ' machine-local time as for submittedDate.
                    If (Date.TryParse(c2mJob.tracking(0).dateTime, parsedDateTime)) Then
                        dr("USPSStatusDateTimeUTC") = CType(DateTime.SpecifyKind(parsedDateTime.ToUniversalTime, DateTimeKind.Utc), DateTimeOffset)
                    End If


                End If

                'fill barcode fileds. Values will be all 0's at first
                If c2mJob.trackingType = "IMPB" And c2mJob.tracking.Count = 1 Then
                    ' IMPB fills barCodeTracking only when there is exactly one tracking entry.
                    ' IMB fills barCodeTracing from the first of any number of entries. In either
                    ' case the other barcode column stays DBNull.
                    dr("barCodeTracking") = c2mJob.tracking(0).barCode
                ElseIf c2mJob.trackingType = "IMB" And c2mJob.tracking.Count > 0 Then
                    dr("barCodeTracing") = c2mJob.tracking(0).barCode
                Else
                    ' All other cases land here: tracking type NO, any other type, an empty list,
                    ' or IMPB with more than one entry. They blank both barcode columns and
                    ' overwrite the status text set above with empty strings, while
                    ' USPSStatusDateTimeUTC keeps any value parsed above.
                    dr("barCodeTracking") = String.Empty
                    dr("barCodeTracing") = String.Empty

                    dr("USPSStatus") = String.Empty
                    dr("USPSStatusDateTime") = String.Empty
                End If

                dt.Rows.Add(dr)

            Next

            Return dt.Rows.Count

        End Function
        ''' <summary>
        ''' Builds the empty schema shared by every job-listing method. Its column names are the
        ''' keys PopulateJobsDatatable writes, so renaming a column means changing both methods.
        ''' </summary>
        Public Shared Function CreateJobsDatatable() As DataTable

            Dim dt As New DataTable
            With dt.Columns
                ' Type.GetType with a full System type name resolves the core library types,
                ' giving typed columns that reject values which cannot convert to them.
                .Add("id", Type.GetType("System.Int32"))
                .Add("invoice", Type.GetType("System.String"))
                .Add("dateUpdated", Type.GetType("System.DateTime"))
                .Add("product", Type.GetType("System.String"))
                .Add("document", Type.GetType("System.String"))
                .Add("DocumentName", Type.GetType("System.String"))
                .Add("RecipientName", Type.GetType("System.String"))

                .Add("submittedDate", Type.GetType("System.DateTime"))
                .Add("submittedDateUTC", Type.GetType("System.DateTimeOffset"))

                .Add("completedDate", Type.GetType("System.DateTime"))
                .Add("completedDateUTC", Type.GetType("System.DateTimeOffset"))

                .Add("mailingDate", Type.GetType("System.DateTime"))
                .Add("jobStatus", Type.GetType("System.String"))
                .Add("addressList", Type.GetType("System.String"))
                .Add("layout", Type.GetType("System.String"))
                .Add("productionTime", Type.GetType("System.String"))
                .Add("envelope", Type.GetType("System.String"))
                .Add("color", Type.GetType("System.String"))
                .Add("paperType", Type.GetType("System.String"))
                .Add("printOption", Type.GetType("System.String"))
                .Add("mailClass", Type.GetType("System.String"))
                .Add("jobDocumentId", Type.GetType("System.Int32"))
                .Add("jobAddressId", Type.GetType("System.Int32"))
                .Add("addressMappingId", Type.GetType("System.Int32"))
                .Add("noOfPieces", Type.GetType("System.Int32"))
                .Add("jobCost", Type.GetType("System.Decimal"))
                .Add("trackingType", Type.GetType("System.String"))

                .Add("barCodeTracking", Type.GetType("System.String"))
                .Add("barCodeTracing", Type.GetType("System.String"))
                .Add("USPSStatus", Type.GetType("System.String"))
                ' USPSStatusDateTime stays a string so that tracking times which do not parse are
                ' still kept; the parsed form goes into the DateTimeOffset column below it.
                .Add("USPSStatusDateTime", Type.GetType("System.String"))
                .Add("USPSStatusDateTimeUTC", Type.GetType("System.DateTimeOffset"))


            End With

            Return dt

        End Function

        ''' <summary>
        ''' Async form of CreateJob, with the same form fields in the same order but no enclosure
        ''' parameter, so this body never carries an enclosure.
        ''' </summary>
        Public Async Function CreateJobAsync(RestURL As String, AuthInfo As String, DocumentClass As String, Layout As String,
                        ProductionTime As String, Envelope As String, Color As String, PaperType As String,
                        PrintOption As String, MailClass As String, DocumentID As Integer, AddressID As Integer,
                        ProjectID As Integer, ReturnName As String, ReturnOrganization As String, ReturnAddress1 As String,
                        ReturnAddress2 As String, ReturnCity As String, ReturnState As String, ReturnZIP As String,
                        ClientID As Integer) As Task(Of PFDataResponse)

            Dim PFDataResp As New PFDataResponse

            Dim requestBody = New Specialized.NameValueCollection From {
                    {"documentClass", DocumentClass},
                    {"layout", Layout},
                    {"productionTime", ProductionTime},
                    {"envelope", Envelope},
                    {"color", Color},
                    {"paperType", PaperType},
                    {"printOption", PrintOption},
                    {"mailClass", MailClass}
                }

            requestBody.Add("documentId", DocumentID)
            requestBody.Add("addressId", AddressID)
            requestBody.Add("projectId", ProjectID)
            requestBody.Add("rtnName", ReturnName)
            requestBody.Add("rtnOrganization", ReturnOrganization)
            requestBody.Add("rtnaddress1", ReturnAddress1)
            requestBody.Add("rtnaddress2", ReturnAddress2)
            requestBody.Add("rtnCity", ReturnCity)
            requestBody.Add("rtnState", ReturnState)
            requestBody.Add("rtnZip", ReturnZIP)
            requestBody.Add("appSignature", ClientID.ToString())

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            ' Awaiting the helper's async post releases the calling thread while the request runs.
            ' The reply then goes through ProcessC2MAPIError exactly as in CreateJob.
            Dim APIResponse As RMAPIResponse = Await Click2MailAPIHelper.PostClick2MailFormDataAsync(RestURL, AuthInfo, "/jobs", requestBody)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            Return PFDataResp

        End Function

        ''' <summary>
        ''' Async form of SubmitJob, with the same single billingType field and the same path.
        ''' </summary>
        Public Async Function SubmitJobAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal JobID As Integer, ByVal BillingType As String) As Task(Of PFDataResponse)

            Dim PFDataResp As New PFDataResponse

            Dim posts = New Specialized.NameValueCollection From {
                    {"billingType", BillingType}
                }

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Await Click2MailAPIHelper.PostClick2MailFormDataAsync(RestURL, AuthInfo, "/jobs/" & JobID.ToString() & "/submit", posts)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            Return PFDataResp

        End Function

        ''' <summary>
        ''' Async form of GetCostEstimate without the enclosure options, so the query always ends at
        ''' paymentType.
        ''' </summary>
        Public Async Function GetCostEstimateAsync(RestURL As String, ByVal AuthInfo As String, ByVal DocumentClass As String, ByVal Layout As String, ByVal ProductionTime As String, ByVal Envelope As String, ByVal Color As String, ByVal PaperType As String, ByVal PrintOption As String, ByVal MailClass As String, ByVal Quantity As Integer, ByVal NonStandardQuantity As Integer, ByVal InternationalQuantity As Integer, ByVal NumberOfPages As Integer, ByVal PaymentType As String) As Task(Of PFDataResponse)

            Dim PFDataResp As New PFDataResponse

            Dim requestSuffix As String

            requestSuffix = "?documentClass=" & Net.WebUtility.UrlEncode(DocumentClass) &
                "&layout=" & Net.WebUtility.UrlEncode(Layout) &
                "&productionTime=" & Net.WebUtility.UrlEncode(ProductionTime) &
                "&envelope=" & Net.WebUtility.UrlEncode(Envelope) &
                "&color=" & Net.WebUtility.UrlEncode(Color) &
                "&paperType=" & Net.WebUtility.UrlEncode(PaperType) &
                "&printOption=" & Net.WebUtility.UrlEncode(PrintOption) &
                "&mailClass=" & Net.WebUtility.UrlEncode(MailClass) &
                "&quantity=" & Net.WebUtility.UrlEncode(Quantity.ToString()) &
                "&nonStandardQuantity=" & Net.WebUtility.UrlEncode(NonStandardQuantity.ToString()) &
                "&internationalQuantity=" & Net.WebUtility.UrlEncode(InternationalQuantity.ToString()) &
                "&numberOfPages=" & Net.WebUtility.UrlEncode(NumberOfPages.ToString()) &
                "&paymentType=" & Net.WebUtility.UrlEncode(PaymentType)

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Await Click2MailAPIHelper.GetClick2MailDataAsync(RestURL, AuthInfo, "/costEstimate/" & requestSuffix)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            Return PFDataResp

        End Function

        ''' <summary>
        ''' Async form of GetJobsForClient, with the same query text, paging rule, success check and
        ''' table filling.
        ''' </summary>
        Public Async Function GetJobsForClientAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal ClientID As Integer, ByVal StartDate As Date, ByVal EndDate As Date, Optional ByVal NumberOfJobs As Integer = -1, Optional ByVal OffSet As Integer = 0, Optional ByVal IgnoreTrackingData As Boolean = False) As Task(Of DataTable)

            'GET /jobs/appSignature ( Get jobs for given appSignature)

            Dim PFDataResp As New PFDataResponse
            Dim requestSuffix As String

            requestSuffix = "?appid=" & ClientID.ToString() & "&ignoreTrackingData=" & IgnoreTrackingData.ToString().ToLower() &
                "&startDate=" & StartDate.ToString("yyyy-MM-dd") &
                "&endDate=" & EndDate.ToString("yyyy-MM-dd")

            If NumberOfJobs > 0 Then
                requestSuffix += "&numberOfJobs=" & NumberOfJobs.ToString()
                If OffSet > 0 Then
                    requestSuffix += "&offset=" & OffSet.ToString()
                End If
            End If

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Await Click2MailAPIHelper.GetClick2MailDataAsync(RestURL, AuthInfo, "/jobs/appSignature" & requestSuffix)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            Dim dt As DataTable = job.CreateJobsDatatable()

            ' Rows are added only when ReturnCode is 0 and XML came back; otherwise the caller
            ' gets the empty table created above.
            If (PFDataResp.ReturnCode = 0 And Not String.IsNullOrEmpty(PFDataResp.ReturnDataAsXML)) Then

                Dim XMLObj = New XMLHelper()
                Dim C2MJob As New job()
                Dim strHelper As New StringHelper()

                C2MJob = XMLObj.Deserialize(Of job)(PFDataResp.ReturnDataAsXML)

                PopulateJobsDatatable(C2MJob.jobList, dt)

            End If

            Return dt

        End Function

        ''' <summary>
        ''' Async form of GetJobCost, with the same details and paymentType query.
        ''' </summary>
        Public Async Function GetJobCostAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal JobID As Integer, ByVal PaymentType As String, Optional ByVal GetDetails As Boolean = False) As Task(Of PFDataResponse)

            Dim PFDataResp As New PFDataResponse

            Dim requestSuffix As String = "?details=" & Net.WebUtility.UrlEncode(GetDetails.ToString().ToLower()) & "&paymentType=" & Net.WebUtility.UrlEncode(PaymentType)

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Await Click2MailAPIHelper.GetClick2MailDataAsync(RestURL, AuthInfo, "/jobs/" & JobID.ToString() & "/cost" & requestSuffix)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            Return PFDataResp

        End Function

        ''' <summary>
        ''' Async form of GetJobInfo. No async GetJobAddressList is built on top of it here.
        ''' </summary>
        Public Async Function GetJobInfoAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal JobID As Integer) As Task(Of PFDataResponse)

            Dim PFDataResp As New PFDataResponse

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Await Click2MailAPIHelper.GetClick2MailDataAsync(RestURL, AuthInfo, "/jobs/info/" & JobID.ToString())

            PFDataResp.ProcessC2MAPIError(APIResponse)

            Return PFDataResp

        End Function

        ''' <summary>
        ''' Async form of GetJobProof, which also posts an empty body to the proof path.
        ''' </summary>
        Public Async Function GetJobProofAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal JobID As Integer) As Task(Of PFDataResponse)

            Dim PFDataResp As New PFDataResponse

            Dim Click2MailAPIHelper As New Click2MailAPIHelper()

            Dim APIResponse As RMAPIResponse = Await Click2MailAPIHelper.PostClick2MailDataAsync(RestURL, AuthInfo, "/jobs/" & JobID.ToString() & "/proof", String.Empty)

            PFDataResp.ProcessC2MAPIError(APIResponse)

            Return PFDataResp

        End Function

    End Class
End Namespace
