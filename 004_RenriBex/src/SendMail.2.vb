' Records each mail-sending request in SQL Server across its lifecycle and reads that record back
' for listings, polling and resumption. BeginSendMailGroup and BeginSendMailProcess insert the
' group row, the SendMail row and the link between them. AddSendMailProcessDetails then adds one
' SendMailDetail row per step attempt, and EndSendMailProcess stamps CompletedOn and stores the
' serialized results. Pollers call GetPendingSendMail, which claims open requests by setting
' Spooling, then load each one with GetSpooledSendMailItem. Enum members are matched to the [Key]
' columns of the SendMailSource and SendMailStep tables through ToString. Methods keep no state
' between calls; each opens its own connection.
Imports Alvinex.Core
Imports Alvinex.Core.Common
Imports Alvinex.Core.Extensions
Imports itext.styledxmlparser.util
Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports System.Data.Common
Imports System.Net.Mail
Imports System.Text

''' <summary>
''' Holds no instance fields, so an instance only gives access to the methods, and the Shared log
''' methods need no instance at all.
''' </summary>
Public Class SendMail

#Region "SendMail Enums"

    ''' <summary>
    ''' Each member name is passed through ToString and compared with SendMailSource.[Key].
    ''' GetSpooledSendMailItem parses a stored key back with Enum.Parse, so renaming a member breaks
    ''' both directions.
    ''' </summary>
    Public Enum SendMailSource
        RentManagerEviction
        RentManagerProspect
        RentManagerTenant
        RentManagerViolation
        Custom
        AddressWizard
        RentManagerOwner
        RentManagerVendor
    End Enum

    ''' <summary>
    ''' Member names are matched to SendMailStep.[Key] within one source. Step order comes from the
    ''' StepNumber column in the table, not from the order of members here.
    ''' </summary>
    Public Enum SendMailStep
        Start
        Validation
        LetterGeneration
        LetterGenerationRetry
        SendMail
        SendMailMock
        SendMailBatch
        SendMailBatchStatusCheck
        SendMailBatchStatusReconciliation
        SendMailSingle
        SendMailSingleRetry
        SendMailTransformOutput
        SendMailSaveJobs
        SendMailComputeCost
        ChargeOwner
        ChargeOwnerAttachInvoice
        ChargeResident
        AttachNotesToHistory
        AttachLetterToHistory
        AttachAffidavitToHistory
        SetIsCommunicationSent
        InvoiceAndBillClient
        InvoiceAndBillClientAttachInvoice
        CompletedNotificationEmail
        Completed
    End Enum

#End Region

#Region "SendMailItem Class"

    ''' <summary>
    ''' Snapshot of one SendMail row, filled by GetSpooledSendMailItem. It has no link back to the
    ''' database, so changing it does not update the row.
    ''' </summary>
    Public Class SendMailItem
        Public Property ID As Guid
        Public Property UserID As String
        Public Property Source As SendMail.SendMailSource
        Public Property ClientID As Integer
        Public Property LocationID As Integer
        Public Property Request As String
        ''' <summary>
        ''' True once EndSendMailProcess has set CompletedOn.
        ''' </summary>
        Public Property IsComplete As Boolean
        ''' <summary>
        ''' Derived rather than stored: the highest StepNumber recorded in SendMailDetail, or the
        ''' lowest active StepNumber of the source when no detail exists yet.
        ''' </summary>
        Public Property CurrentStepNumber As Integer
        Public Property CreatedOn As Date
        Public Property MailingCount As Integer
        Public Property MailingSuccessCount As Integer
        Public Property OtherIssueCount As Integer
    End Class

#End Region

#Region "SendMailSourceID and SendMailStepID Functions"

    ''' <summary>
    ''' This function helps to banish SQL scalar queries embedded and scattered across
    ''' various code points and consolidates them all in one place that is easy to
    ''' change (rather than being spread across multiple files or projects).
    ''' </summary>
    Public Function GetSourcesID(ByVal connectionString As String, ByVal applicationKey As Application, ByVal sendMailSourceKey As SendMailSource) As (Integer, Integer)
        Dim HelperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()
        Dim Query As String

        ' CInt(False) is 0. These values are replaced from the reader or an exception is thrown,
        ' so the zeros are never returned.
        Dim ApplicationID As Integer = CInt(False)
        Dim SendMailSourceID As Integer = CInt(False)

        Query = SourcesIDQuery

        Using Connection = HelperSQL.GetConnection(connectionString)
            ' Both IDs come back in a single row because the query is two scalar subqueries.
            Using Reader = HelperSQL.GetDataReader(Connection, String.Format(Query, applicationKey.ToString(), sendMailSourceKey.ToString()))
                If Reader.Read() Then
                    ' A key that matches no row gives NULL in its column, and GetInt32 then raises
                    ' an exception instead of returning 0.
                    ApplicationID = Reader.GetInt32(0)
                    SendMailSourceID = Reader.GetInt32(1)
                Else
                    Throw New ApplicationException(String.Format("Could not load Application ['{0}'] and SendMailSource ['{1}']  by Keys", applicationKey, sendMailSourceKey))
                End If
            End Using
        End Using

        ' Item1 is the Application ID and Item2 is the SendMailSource ID; BeginSendMailProcess
        ' writes them in that order.
        Return (ApplicationID, SendMailSourceID)
    End Function

    ''' <summary>
    ''' Shared by both GetSourcesID overloads. {0} is the application key and {1} is the source key.
    ''' Because there is no FROM clause, the result is always exactly one row, with NULL for a key
    ''' that is not found.
    ''' </summary>
    Private Const SourcesIDQuery As String = "Select
(Select ID From Application Where [Key] = '{0}') As ApplicationID,
(Select ID From SendMailSource Where [Key] = '{1}') As SendMailSourceID"

    ''' <summary>
    ''' The same IDs read over DbBridge, for callers that reach the database only through it.
    ''' </summary>
    Public Function GetSourcesID(ByVal bridgeParams As DbBridgeConnectionParams, ByVal applicationKey As Application, ByVal sendMailSourceKey As SendMailSource) As (Integer, Integer)
        ' Only the first row is read, which is enough since the query yields one. CInt on a NULL
        ' column from an unknown key raises an exception.
        Dim Row = New DataProvider().GetDataTable(Nothing, bridgeParams, String.Format(SourcesIDQuery, applicationKey.ToString(), sendMailSourceKey.ToString())).Rows(0)
        Return (CInt(Row(0)), CInt(Row(1)))
    End Function

    Public Function GetSendMailSourceStepID(ByVal connectionString As String, ByVal sendMailSource As SendMailSource, ByVal sendMailStep As SendMailStep) As Guid
        Dim HelperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()

        Dim Query As String

        ' Step keys are unique only within a source, so the source ID is resolved first and then
        ' used to narrow the step lookup. String.Format writes the enum arguments as their member
        ' names.
        Query = String.Format("Declare @SendMailSourceID int = (Select ID From SendMailSource Where [Key] = '{0}');
Select ID From SendMailStep Where SendMailSourceID = @SendMailSourceID and [Key] = '{1}'", sendMailSource, sendMailStep)
        Return HelperSQL.ExecuteScalar(Of Guid)(connectionString, Query)
    End Function

#End Region

#Region "Begin and End Functions"

    ''' <summary>
    ''' Logs an in-progress send mail group for the purposes of maintaining an audit trail and
    ''' to simplify the process of querying, filtering, and reading group send mail requests.
    ''' </summary>
    Public Function BeginSendMailGroup(ByVal sendMailGroupTransactionId As Guid, ByVal connectionString As String, ByVal requestJson As String) As Guid
        Dim HelperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()
        Dim Query As String

        ' The ID comes from the caller and is returned unchanged, so the caller can pass the same
        ' value to BeginSendMailProcess for each request in the group. The JSON goes through
        ' PrepareStringForSQL because it is embedded in a quoted literal.
        Query = String.Format("Insert Into SendMailGroup (ID, Request)
                Values ('{0}', '{1}')",
                sendMailGroupTransactionId, HelperSQL.PrepareStringForSQL(requestJson))

        HelperSQL.ExecuteSQLStatement(connectionString, Query)

        Return sendMailGroupTransactionId
    End Function

    Public Function BeginSendMailProcess(ByVal sendMailGroupTransactionId As Guid, ByVal sendMailTransactionID As Guid, ByVal connectionString As String, ByVal userID As String, ByVal clientID As Integer, ByVal locationID As Integer, ByVal mailingCount As Integer, ByVal applicationKey As Application, ByVal sourceKey As SendMailSource, ByVal requestJson As String) As Guid
        Dim HelperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()
        Dim Query As String

        ' IDs are resolved before anything is written; an unknown key throws here, so no SendMail
        ' row is created.
        Dim sourcesID = GetSourcesID(connectionString, applicationKey, sourceKey)

        ' One batch writes the SendMail row and its SendMailGroupItem link to the group made by
        ' BeginSendMailGroup. A Nothing userID is stored as an empty string. CompletedOn is left
        ' unset, which is how the listing and pending queries recognise an open request.
        Query = String.Format("
Insert Into SendMail (ID, UserID, ClientID, LocationID, ApplicationID, SendMailSourceID, MailingCount, Request)
Values ('{0}', '{1}', {2}, {3}, {4}, {5}, {6}, '{7}');

Insert Into SendMailGroupItem (SendMailGroupID, SendMailID)
Values ('{8}', '{9}');", sendMailTransactionID, HelperSQL.PrepareStringForSQL(If(userID, String.Empty)), clientID, locationID, sourcesID.Item1, sourcesID.Item2, mailingCount, HelperSQL.PrepareStringForSQL(requestJson), sendMailGroupTransactionId, sendMailTransactionID)

        HelperSQL.ExecuteSQLStatement(connectionString, Query)

        Return sendMailTransactionID
    End Function

    ''' <summary>
    ''' Closes a request: sets CompletedOn to the server's UTC time, writes the counts and success
    ''' flag, and stores the whole result object as JSON in Response. After this, GetPendingSendMail
    ''' no longer returns the request and GetSendMailResults starts returning its data.
    ''' </summary>
    Public Async Function EndSendMailProcess(Of TMaiLRecipient As IMailRecipient)(ByVal connectionString As String, ByVal sendMailItem As SendMailItem, ByVal sendMailResults As PFResult(Of IList(Of SendMailResult(Of TMaiLRecipient))), ByVal isSuccess As Boolean, ByVal hasSuccessfulMailings As Boolean, ByVal mailingSuccessCount As Integer, ByVal otherIssueCount As Integer, ByVal ApplicationKey As Application, ByVal SendMailSource As SendMailSource, ByVal ApiResultFailureValue As String, Optional ByVal logger As ILogger = Nothing) As Task(Of Guid)

        Dim HelperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()
        Dim C2MJobHelper As RenriBex.C2MJobHelper = New RenriBex.C2MJobHelper()

        If logger Is Nothing Then
            logger = NullLogger.Instance
        End If

        'Convert results into json
        Dim jsonresults As JsonSerializerSettings = New JsonSerializerSettings()
        ' The stored JSON uses camel-case property names. The settings later passed to
        ' GetSendMailResults must map those names back onto SendMailResult.
        jsonresults.ContractResolver = New CamelCasePropertyNamesContractResolver()
        Dim sendMailResultsJson As String = JsonConvert.SerializeObject(sendMailResults, jsonresults)

        Dim SQLQuery As String

        ' Sent as a parameterized command, so the JSON and counts need no escaping.
        SQLQuery = "Update SendMail Set CompletedOn = GetUtcDate(), MailingSuccessCount = @MailingSuccessCount, OtherIssueCount = @OtherIssueCount, IsSuccess = @IsSuccess, Response = @Response Where ID = @ID"

        Using Connection = HelperSQL.GetConnection(connectionString)
            Connection.Open()
            Using Command = New SqlCommand(SQLQuery, Connection)
                Command.Parameters.AddWithValue("@MailingSuccessCount", mailingSuccessCount)
                Command.Parameters.AddWithValue("@OtherIssueCount", otherIssueCount)
                Command.Parameters.AddWithValue("@IsSuccess", isSuccess)
                Command.Parameters.AddWithValue("@Response", sendMailResultsJson)
                Command.Parameters.AddWithValue("@ID", sendMailItem.ID)
                Await Command.ExecuteNonQueryAsync()
            End Using
        End Using

        Return sendMailItem.ID
    End Function

#End Region

#Region "Listing Functions"

    ''' <summary>
    ''' Returns Nothing while the request is still open (CompletedOn is null) or when its Response
    ''' is empty. Otherwise it returns the object that EndSendMailProcess serialized.
    ''' </summary>
    Public Function GetSendMailResults(Of TMailRecipient As {IMailRecipient})(ByVal connectionString As String, ByVal sendMailID As Guid, ByVal serializerSettings As JsonSerializerSettings) As PFResult(Of IList(Of SendMailResult(Of TMailRecipient)))
        Dim helperSQL As New SQLServerHelper

        Dim results As PFResult(Of IList(Of SendMailResult(Of TMailRecipient))) = Nothing

        Dim sqlQuery As String = $"Select response From SendMail Where ID = '{sendMailID}' and CompletedOn Is Not Null"
        Dim responseFromDb As String = helperSQL.ExecuteScalar(Of String)(connectionString, sqlQuery)

        If Not String.IsNullOrEmpty(responseFromDb) Then
            ' The caller's settings must read the camel-case names written by EndSendMailProcess.
            results = JsonConvert.DeserializeObject(Of PFResult(Of IList(Of SendMailResult(Of TMailRecipient))))(responseFromDb, serializerSettings)
        End If

        Return results
    End Function

    ''' <summary>
    ''' Lists requests for one application within a date range, filtered optionally by user, client
    ''' and location. An empty user and -1 for client or location mean no filter. Rows with
    ''' LocationID -1 pass any location filter.
    ''' </summary>
    Public Function GetSendMailListing(ByVal connectionString As String, ByVal application As Application, ByVal FromDate As Date, ByVal ToDate As Date, ByVal userIdFilter As String, Optional ByVal clientIdFilter As Integer = -1, Optional ByVal locationIdFilter As Integer = -1) As DataTable
        Dim helperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()

        Dim sqlQuery As String
        ' A Nothing user filter becomes empty, which the query's NullIf treats as no filter. The
        ' same value fills both placeholders {3} and {4}.
        Dim safeUserIdFilter As String = helperSQL.PrepareStringForSQL(If(userIdFilter, String.Empty))

        ' The CTE applies the filters once, and both the main select and the cost-code subquery
        ' reuse it. Cost codes are grouped per request and then joined by string_agg, which
        ' removes duplicates and sorts them: recipients coded B, A, B give "A, B". Because of the
        ' inner join on CCA, a request whose Request JSON has no recipients is left out. Inner
        ' joins to Client, Company and AspNetUsers drop rows without a match. Charge amounts show
        ' 0 and Enclosure shows '' when their flag is not set.
        sqlQuery = String.Format("
;With SendMailFiltered (ID)
As
(
	Select
		SM.ID
	From
		SendMail SM
			Inner Join [Application] A on SM.ApplicationID = A.ID
Where A.[Key] = '{0}'
	And SM.CreatedOn Between '{1}' And '{2}'
	And (NullIf('{3}', '') Is Null Or SM.UserID = NullIf('{4}', ''))
	And (NullIf({5}, -1) Is Null Or SM.ClientID = NullIf({6}, -1))
    And (NullIf({7}, -1) Is Null Or SM.LocationID = -1 Or SM.LocationID = NullIf({8}, -1))
)
Select
	SM.[ID] AS SendMailID,
	U.[email] As UserName,
	--A.[Key] AS ApplicationKey,
	CP.[CompanyName],
	SMS.[Name] As SendMailSource,
	SM.CreatedOn,
	Case
		When SM.CompletedOn Is Null Then 'Pending'
		Else 'Complete'
	End As [Status],
	SM.IsSuccess,
	SM.[LocationID],
	SM.MailingCount,
	SM.MailingSuccessCount,
	SM.request As Request,
	SMRQ.[LetterTemplate],
	SMRQ.ChargeOwner,
    IIF(SMRQ.ChargeOwner = 1, SMRQ.ChargeOwnerAmount, 0) As ChargeOwnerAmount,
	SMRQ.ChargeResident,
    IIF(SMRQ.ChargeResident = 1, SMRQ.ChargeResidentAmount, 0) As ChargeResidentAmount,
    SMRQ.AttachAffidavit,
	SMRQ.AttachLetter,
	SMRQ.DocumentClass,
	SMRQ.Layout,
	SMRQ.ProductionTime,
	SMRQ.Envelope,
	SMRQ.Color,
	SMRQ.PaperType,
	SMRQ.PrintOption,
	SMRQ.MailClass,
	SMRQ.IncludeEnclosure,
	IIF(SMRQ.IncludeEnclosure = 1, SMRQ.Enclosure, '') As Enclosure,
    Cast(IIF(SMRQ.IncludeConfirmationOfMailing = 1, SMRQ.IncludeConfirmationOfMailing, 0) as bit) As IncludeConfirmationOfMailing,
	CCA.[CostCodes]
From
	SendMailFiltered SMF
		Inner Join SendMail SM On SMF.ID = SM.ID
		Inner Join [Application] A on SM.ApplicationID = A.ID
		Inner Join [SendMailSource] SMS on SM.SendMailSourceID = SMS.ID
		Inner Join Client CL on SM.ClientID = CL.ClientID
		Inner Join Company CP on CL.CompanyID = CP.CompanyID
		Inner Join [security].[AspNetUsers] U on SM.UserID = U.ID
		Inner Join (
			Select 
				CC.[SendMailID] As SendMailID,
				string_agg(CC.[CostCode], N', ') WITHIN GROUP (ORDER BY CC.[CostCode] ASC) As CostCodes
			From (
				Select
					iSM.[ID] AS SendMailID,
					SMRQR.[CostCode]
				From
					SendMailFiltered iSMF
						Inner Join SendMail iSM on iSMF.ID = iSM.ID
						CROSS APPLY OPENJSON(iSM.[Request],'$')
						WITH (
							Recipients nvarchar(max) '$.recipients' AS JSON
						) AS SMRQ
						CROSS APPLY OPENJSON(SMRQ.Recipients,'$')
						WITH (
							RecipientID uniqueidentifier '$.recipientID',
							CostCode nvarchar(200) '$.costCode'
						) AS SMRQR
				Group By iSM.[ID], SMRQR.[CostCode]
			) CC
			Group By CC.[SendMailID]
		) CCA On CCA.SendMailID = SM.ID
		CROSS APPLY OPENJSON(SM.[Request],'$')
		WITH (
			LetterTemplate VARCHAR(100) '$.letterTemplateText',
			ChargeOwner bit '$.chargeOwner',
			ChargeOwnerAmount decimal(10,2) '$.chargeOwnerAmount',
			ChargeResident bit '$.chargeResident',
			ChargeResidentAmount decimal(10,2) '$.chargeResidentAmount',
			AttachAffidavit bit '$.attachAffidavit',
			AttachLetter bit '$.attachLetter',
			DocumentClass VARCHAR(100) '$.documentClassText',
			Layout VARCHAR(100) '$.layoutText',
			ProductionTime VARCHAR(100) '$.productionTimeText',
			Envelope VARCHAR(100) '$.envelopeText',
			Color VARCHAR(100) '$.colorText',
			PaperType VARCHAR(100) '$.paperTypeText',
			PrintOption VARCHAR(100) '$.printOptionText',
			MailClass VARCHAR(100) '$.mailClassText',
			IncludeEnclosure bit '$.includeEnclosure',
			Enclosure VARCHAR(100) '$.enclosureText',
			IncludeConfirmationOfMailing bit '$.includeConfirmationOfMailing'
		) AS SMRQ
Order By SM.CreatedOn Desc
", application, New SqlTypes.SqlDateTime(FromDate).ToInvariantSqlString(), New SqlTypes.SqlDateTime(ToDate.AddDays(1).AddSeconds(-1)).ToInvariantSqlString(), safeUserIdFilter, safeUserIdFilter, clientIdFilter, clientIdFilter, locationIdFilter, locationIdFilter)

        ' The upper bound passed above is ToDate plus one day minus one second, so a ToDate at
        ' midnight covers that whole day up to 23:59:59.
        Dim sendMailItemsTable = helperSQL.GetDataTable(connectionString, sqlQuery)

        If Not sendMailItemsTable Is Nothing Then
            ' Adds an explicit-UTC copy of CreatedOn. The reader returns the date with no kind, so
            ' SpecifyKind marks it as UTC before it is converted to a DateTimeOffset with zero
            ' offset.
            sendMailItemsTable.Columns.Add("CreatedOnUTC", Type.GetType("System.DateTimeOffset"))

            For Each dt As DataRow In sendMailItemsTable.Rows
                dt("CreatedOnUTC") = CType(DateTime.SpecifyKind(CDate(dt("CreatedOn")), DateTimeKind.Utc), DateTimeOffset)
            Next
        End If
        Return sendMailItemsTable
    End Function

    ''' <summary>
    ''' Returns one row per C2MJob for completed requests that had at least one successful mailing,
    ''' with the submitter's email and the cost code of the matching recipient. Client -1 means all
    ''' clients. The location filter always applies, but rows with LocationID -1 match any location.
    ''' </summary>
    Public Function GetSendMailJobListing(ByVal connectionString As String, ByVal application As Application, ByVal FromDate As Date, ByVal ToDate As Date, ByVal clientIdFilter As Integer, ByVal locationIdFilter As Integer) As DataTable
        Dim helperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()

        Dim sqlQuery As String

        ' The date window is widened by one day on each side of the FromDate to end-of-ToDate
        ' range. The filtered IDs and the recipients expanded from the request JSON are stored in
        ' table variables, so the JSON is parsed once. The left join keeps jobs whose RecipientID
        ' is not in the request, with a null CostCode. The output has two RecipientID columns: one
        ' from the request and one from the job.
        sqlQuery = String.Format("
Declare @SendMailFiltered Table (ID uniqueidentifier Primary key, IncludeConfirmationOfMailing bit)
Insert Into @SendMailFiltered
Select
	SM.ID,
	SMRQ.IncludeConfirmationOfMailing
From
	SendMail SM
		Inner Join [Application] A on SM.ApplicationID = A.ID
		CROSS APPLY OPENJSON(SM.[Request],'$')
		WITH (
			IncludeConfirmationOfMailing bit '$.includeConfirmationOfMailing'
		) AS SMRQ
Where A.[Key] = '{0}'
    And SM.CreatedOn Between DateAdd(Day, -1, '{1}') And DateAdd(Day, 1, '{2}')
	And (NullIf({3}, -1) Is Null Or SM.ClientID = NullIf({4}, -1))
	And SM.CompletedOn Is Not Null
	And SM.MailingSuccessCount != 0
    And (SM.LocationID = {5} Or SM.LocationID = -1)

Declare @Recipients Table (ID UniqueIdentifier, RecipientID UniqueIdentifier, CostCode NVarchar(255))
Insert Into @Recipients
Select
	iSMF.ID,
	iSMRQR.RecipientID As RecipientID,
	iSMRQR.CostCode As CostCode
From @SendMailFiltered iSMF
	Inner Join SendMail SM On SM.ID = iSMF.ID
	CROSS APPLY OPENJSON(SM.[Request],'$')
	WITH (
		Recipients NVarchar(max) '$.recipients' AS JSON
	) AS iSMRQ
	CROSS APPLY OPENJSON(iSMRQ.Recipients,'$')
	WITH (
		RecipientID UniqueIdentifier '$.recipientID',
		CostCode NVarchar(200) '$.costCode'
	) AS iSMRQR;

Select
	J.[C2MJobID],
    U.[Email] As SubmittedBy,
    SMRQR.CostCode,
	SMRQR.RecipientID,
	J.RecipientID,
    Cast(IIF(SMF.IncludeConfirmationOfMailing = 1, SMF.IncludeConfirmationOfMailing, 0) as bit) As IncludeConfirmationOfMailing
From @SendMailFiltered SMF
		Inner Join SendMail SM on SMF.ID = SM.ID
		Inner Join [Application] A on SM.ApplicationID = A.ID
		Inner Join [SendMailSource] SMS on SM.SendMailSourceID = SMS.ID
		Inner Join [C2MJob] J on SM.ID = J.SendMailID
        Inner Join [security].[AspNetUsers] U on SM.UserID = U.ID
		Left Join @Recipients SMRQR On SM.ID = SMRQR.ID And J.RecipientID = SMRQR.RecipientID
Order By J.[C2MJobID] Desc
", application, New SqlTypes.SqlDateTime(FromDate).ToInvariantSqlString(), New SqlTypes.SqlDateTime(ToDate.AddDays(1).AddSeconds(-1)).ToInvariantSqlString(), clientIdFilter, clientIdFilter, locationIdFilter)

        Dim sendMailItemsTable = helperSQL.GetDataTable(connectionString, sqlQuery)
        Return sendMailItemsTable
    End Function

    ''' <summary>
    ''' Returns the name, not the key, of the highest-numbered step recorded for the request. When
    ''' no detail exists, the left join gives one row with a NULL step, and ISNULL falls back to the
    ''' lowest-numbered active step of the request's source.
    ''' </summary>
    Public Function GetSendMailCurrentStep(ByVal connectionString As String, ByVal sendMailID As Guid) As String
        Dim helperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()
        Dim sqlQuery As String

        ' Top 1 with StepNumber Desc picks the latest step reached. An unknown ID gives no row at
        ' all.
        sqlQuery = String.Format("
Select Top 1
	ISNULL(SMST.[Name], (Select Top 1 iSMST.[Name] From SendMailStep iSMST Where iSMST.SendMailSourceID = SM.SendMailSourceID And iSMST.Active = 1 Order By iSMST.StepNumber Asc))
From SendMail SM
	Left Join SendMailDetail SMD on SM.ID = SMD.SendMailID
	Left Join SendMailStep SMST on SMD.SendMailStepID = SMST.ID
Where SM.ID = '{0}'
Order By SMST.StepNumber Desc", sendMailID)

        Return helperSQL.ExecuteScalar(Of String)(connectionString, sqlQuery)
    End Function

    ''' <summary>
    ''' Finds and claims the open requests of one application and source that are waiting right
    ''' after the given step. A request qualifies if it has a detail for that step and none for a
    ''' later active step. Example with steps 0, 1, 2 and details for 0 and 1: asking for step 1
    ''' returns it, while asking for 0 or 2 does not. A request with no details qualifies only when
    ''' the given step is the source's step 0. IsSuccess on the details is not checked.
    ''' </summary>
    Public Function GetPendingSendMail(ByVal connectionString As String, ByVal applicationKey As Application, ByVal sendMailSource As SendMailSource, ByVal sendMailStep As SendMailStep) As IList(Of Guid)
        Dim pending As New List(Of Guid)
        Dim helperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()
        Dim UniqueID As Guid = Guid.NewGuid()
        Dim SQLQuery As String

        ' Requests whose Spooling is within the last 120 minutes are skipped. The same batch then
        ' sets Spooling on every returned ID, so a later poll does not pick them up again until
        ' that window passes.
        SQLQuery = "Declare @Now DateTime = GetUTCDate();
Declare @ApplicationID int = (Select ID From [Application] Where [Key] = @ApplicationKey);
Declare @SendMailSourceID int = (Select ID From [SendMailSource] Where [Key] = @SendMailSourceKey);
Declare @SendMailStepID uniqueIdentifier, @StepNumber int;
Declare @Pending As Table (ID uniqueIdentifier primary key);

Select @SendMailStepID = ID, @StepNumber = StepNumber From [SendMailStep] Where SendMailSourceID = @SendMailSourceID And [Key] = @SendMailStepKey;

Insert @Pending
Select Distinct(SM.ID) As ID From SendMail SM
Left Join SendMailDetail SMD On SM.ID = SMD.SendMailID
	Where SM.CompletedOn Is Null
        And SM.ApplicationID = @ApplicationID
        And SM.SendMailSourceID = @SendMailSourceID
        And
		(
			(
				SMD.SendMailStepID = @SendMailStepID
				And Not Exists (
					Select iSMD.ID
					From SendMailDetail iSMD
						Inner Join SendMailStep iSMST On iSMD.SendMailStepID = iSMST.ID
					Where iSMD.SendMailID = SM.ID And iSMST.Active = 1 And iSMST.StepNumber > @StepNumber
				)
			)
			Or (
				SMD.ID Is Null
				And Exists (
					Select 1
					From [SendMailStep] iSMS
					Where iSMS.SendMailSourceID = @SendMailSourceID
						And iSMS.StepNumber = 0
						And iSMS.ID = @SendMailStepID
				)
			)
		)
		And (SM.Spooling Is Null OR SM.Spooling < DATEADD(minute, -120, GetUtcDate()));

Update SendMail
	Set Spooling = @Now
From @Pending P
	Inner Join SendMail On SendMail.ID = P.ID;

Select ID From @Pending
"

        Using Connection = HelperSQL.GetConnection(connectionString)
            Connection.Open()
            Using Command = New SqlCommand(SQLQuery, Connection)
                ' Keys are sent as parameters using the enum member names, which must match the
                ' [Key] columns.
                Command.Parameters.AddWithValue("@ApplicationKey", applicationKey.ToString())
                Command.Parameters.AddWithValue("@SendMailSourceKey", sendMailSource.ToString())
                Command.Parameters.AddWithValue("@SendMailStepKey", sendMailStep.ToString())
                Using Reader = Command.ExecuteReader
                    While Reader.Read()
                        pending.Add(Reader.GetGuid(0))
                    End While
                End Using
            End Using
        End Using

        Return pending
    End Function

    ''' <summary>
    ''' Resets Spooling to now for one request. This restarts the 120-minute window during which
    ''' GetPendingSendMail skips it, which matters for work that runs longer than that window.
    ''' </summary>
    Public Sub SpoolSendMailItem(ByVal connectionString As String, ByVal sendMailId As Guid)
        Dim helperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()
        Dim SQLQuery As String

        SQLQuery = "Update SendMail Set Spooling = GetUtcDate() Where ID = @SendMailID"

        Using Connection = HelperSQL.GetConnection(connectionString)
            Connection.Open()
            Using Command = New SqlCommand(SQLQuery, Connection)
                Command.Parameters.AddWithValue("@SendMailID", sendMailId)

                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Loads one request with its derived state, or returns Nothing when the ID is not found. The
    ''' Spooling column is not checked, so the item is returned whether or not it was claimed.
    ''' </summary>
    Public Function GetSpooledSendMailItem(ByVal connectionString As String, ByVal sendMailId As Guid) As SendMailItem
        Dim item As SendMailItem = Nothing
        Dim helperSQL As SQLServerHelper = New SQLServerHelper()

        ' With no details, CurrentStepNumber is the lowest active step of the source; if the
        ' source has no active steps this is NULL and GetInt32 raises an exception. With details,
        ' it is the highest StepNumber recorded, whether or not that step is active.
        Dim SqlQuery As String = "
Select SM.ID,
    SMS.[Key],
    SM.ClientID,
    SM.LocationID,
    SM.UserID,
    SM.Request,
    SM.CreatedOn,
    SM.MailingCount,
    SM.MailingSuccessCount,
    SM.OtherIssueCount,
    Cast(IIF(SM.CompletedOn Is Null, 0, 1) as bit) As IsComplete,
	Case
		When Not Exists (Select iSMD.SendMailID From SendMailDetail iSMD Where iSMD.SendMailID = SM.ID) Then
			(Select Min(iSMST.StepNumber) From SendMailStep iSMST Where iSMST.SendMailSourceID = SMS.ID And iSMST.Active = 1)
		Else
			(Select Max(iSMST.StepNumber) From SendMailDetail iSMD Inner Join SendMailStep iSMST On iSMD.SendMailStepID = iSMST.ID Where iSMD.SendMailID = SM.ID)
	End As CurrentStepNumber
From SendMail SM
    Inner Join SendMailSource SMS On SM.SendMailSourceID = SMS.ID
Where SM.ID = @ID
"

        Using Connection = helperSQL.GetConnection(connectionString)
            Connection.Open()

            Using Command = New SqlCommand(SqlQuery, Connection)
                Command.Parameters.AddWithValue("@ID", sendMailId)

                Using Reader = Command.ExecuteReader()
                    If Reader.Read() Then
                        ' Reader ordinals must follow the SELECT column order above. The stored
                        ' source key is parsed back into the enum, so a key without a matching
                        ' member throws.
                        item = New RenriBex.SendMail.SendMailItem() With {
                            .ID = Reader.GetGuid(0),
                            .Source = CInt([Enum].Parse(GetType(RenriBex.SendMail.SendMailSource), Reader.GetString(1))),
                            .ClientID = Reader.GetInt32(2),
                            .LocationID = Reader.GetInt32(3),
                            .UserID = Reader.GetString(4),
                            .Request = Reader.GetString(5),
                            .CreatedOn = Reader.GetDateTime(6),
                            .MailingCount = Reader.GetInt32(7),
                            .MailingSuccessCount = Reader.GetInt32(8),
                            .OtherIssueCount = Reader.GetInt32(9),
                            .IsComplete = Reader.GetBoolean(10),
                            .CurrentStepNumber = Reader.GetInt32(11)
                        }
                    End If
                End Using
            End Using
        End Using

        Return item
    End Function

#End Region

#Region "SendMailDetail Functions"

    ''' <summary>
    ''' Returns the request JSON that AddSendMailProcessDetails saved for the given step,
    ''' deserialized into TRequest, so a later run can pick up from that step.
    ''' </summary>
    Public Function ResumeSendMailProcessAtStep(Of TRequest)(ByVal connectionString As String, ByVal sendMailTransactionID As Guid, ByVal sendMailSource As SendMailSource, ByVal sendMailStep As SendMailStep, ByVal serializerSettings As JsonSerializerSettings) As TRequest
        Dim helperSQL As SQLServerHelper = New SQLServerHelper()
        ' The step ID is looked up first, on its own connection, because details store the step ID
        ' rather than its key.
        Dim sendMailStepID As Guid = GetSendMailSourceStepID(connectionString, sendMailSource, sendMailStep)

        ' A step can be recorded more than once, for example on retries; Top 1 ordered by
        ' CreatedOn Desc returns the newest attempt.
        Dim sqlQuery As String = "Select Top 1 request From SendMailDetail
Where SendMailID = @SendMailTransactionID
    And SendMailStepID = @SendMailStepID
Order By CreatedOn Desc"

        Using Connection = helperSQL.GetConnection(connectionString)
            Connection.Open()
            Using Command = New SqlCommand(sqlQuery, Connection)
                Command.Parameters.AddWithValue("@SendMailTransactionID", sendMailTransactionID)
                Command.Parameters.AddWithValue("@SendMailStepID", sendMailStepID)

                Return JsonConvert.DeserializeObject(Of TRequest)(Command.ExecuteScalar(Of String)(), serializerSettings)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Adds one row per step attempt. GetPendingSendMail, GetSendMailCurrentStep,
    ''' GetSpooledSendMailItem and ResumeSendMailProcessAtStep all read these rows, so recording a
    ''' step moves the request forward for pollers whether or not isSuccess is True.
    ''' </summary>
    Public Async Function AddSendMailProcessDetails(ByVal connectionString As String, ByVal sendMailTransactionID As Guid, ByVal sendMailSource As SendMailSource, ByVal sendMailStep As SendMailStep, ByVal actionName As String, ByVal requestJson As String, ByVal responseJson As String, ByVal isSuccess As Boolean) As Task

        Dim HelperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()

        Dim SendMailStepID As Guid

        SendMailStepID = GetSendMailSourceStepID(connectionString, sendMailSource, sendMailStep)

        Dim SQLQuery As String
        SQLQuery = "Insert Into SendMailDetail (SendMailID, SendMailStepID, ActionName, Request, Response, IsSuccess)
Values (@SendMailTransactionID, @SendMailStepID, @ActionName, @Request, @Response, @IsSuccess)"
        Using Connection = HelperSQL.GetConnection(connectionString)
            Connection.Open()
            Using Command = New SqlCommand(SQLQuery, Connection)
                Command.Parameters.AddWithValue("@SendMailTransactionID", sendMailTransactionID)
                Command.Parameters.AddWithValue("@SendMailStepID", SendMailStepID)
                Command.Parameters.AddWithValue("@ActionName", actionName)
                Command.Parameters.AddWithValue("@Request", requestJson)
                Command.Parameters.AddWithValue("@Response", responseJson)
                Command.Parameters.AddWithValue("@IsSuccess", isSuccess)
                Await Command.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

#End Region

#Region "SendMailC2MLog Functions"

    ''' <summary>
    ''' Opens an attempt row for one recipient. EndSendMailC2MLog finds it again by the same
    ''' SendMailID, RecipientID and RetryAttempt, so callers must pass identical values and a
    ''' distinct RetryAttempt per attempt to update only that row.
    ''' </summary>
    Public Shared Sub BeginSendMailC2MLog(ByVal sendMailTransactionId As Guid, ByVal recipientId As Guid, ByVal retryAttempt As Integer, ByVal connectionString As String)
        Dim HelperSQL As RenriBex.SQLServerHelper = New RenriBex.SQLServerHelper()
        Dim SQLQuery As String

        SQLQuery = "Insert Into SendMailC2MLog (SendMailID, RecipientID, RetryAttempt)
                Values (@SendMailTransactionID, @RecipientID, @RetryAttempt)"

        Using Connection = HelperSQL.GetConnection(connectionString)
            Connection.Open()
            Using Command = New SqlCommand(SQLQuery, Connection)
                Command.Parameters.AddWithValue("@SendMailTransactionID", sendMailTransactionId)
                Command.Parameters.AddWithValue("@RecipientID", recipientId)
                Command.Parameters.AddWithValue("@RetryAttempt", retryAttempt)

                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Updates the attempt row in one of two ways. A non-empty exception sets only the Exception
    ''' column and leaves IsSuccess, Response and JobID unchanged. Otherwise those three columns are
    ''' written, with Nothing stored as NULL. If no row matches the key, nothing changes and no
    ''' error is raised.
    ''' </summary>
    Public Shared Sub EndSendMailC2MLog(ByVal sendMailTransactionId As Guid, ByVal recipientId As Guid, ByVal retryAttempt As Integer, ByVal isSuccess As Boolean, ByVal connectionString As String, Optional ByVal responseXml As String = Nothing, Optional ByVal jobId As Integer? = Nothing, Optional ByVal exception As String = Nothing)
        Dim sql As New StringBuilder()
        Dim helperSQL As SQLServerHelper = New SQLServerHelper()

        Using connection = helperSQL.GetConnection(connectionString)
            connection.Open()

            Using command = New SqlCommand()
                command.Connection = connection
                sql.Append("Update SendMailC2MLog Set")

                If Not String.IsNullOrEmpty(exception) Then
                    ' Each parameter is added in the same branch as the clause that uses it, so
                    ' the finished text never refers to a parameter that is missing.
                    command.Parameters.AddWithValue("@Exception", exception)
                    sql.Append(" Exception = @Exception")
                Else
                    command.Parameters.AddWithValue("@IsSuccess", isSuccess)
                    ' The If operator needs one common type for DBNull and String, so the string
                    ' is cast to Object. DBNull.Value makes the column receive NULL.
                    command.Parameters.AddWithValue("@Response", If(responseXml Is Nothing, DBNull.Value, CType(responseXml, Object)))
                    command.Parameters.AddWithValue("@JobID", If(jobId.HasValue, CType(jobId.GetValueOrDefault(), Object), DBNull.Value))

                    sql.Append(" IsSuccess = @IsSuccess,")
                    sql.Append(" Response = @Response,")
                    sql.Append(" JobID = @JobID")
                End If

                ' The leading space separates this clause from whichever SET clause was appended
                ' before it.
                sql.Append(" Where SendMailID = @SendMailTransactionID And RecipientID = @RecipientID And RetryAttempt = @RetryAttempt")
                command.Parameters.AddWithValue("@SendMailTransactionID", sendMailTransactionId)
                command.Parameters.AddWithValue("@RecipientID", recipientId)
                command.Parameters.AddWithValue("@RetryAttempt", retryAttempt)
                command.CommandText = sql.ToString()

                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region "User Functions"

    ''' <summary>
    ''' Returns the email of the given user ID, or an empty string when no user matches.
    ''' </summary>
    Public Async Function GetUserForSend(ByVal connectionString As String, ByVal userId As String) As Task(Of String)
        Dim UserName As String = String.Empty
        Dim helperSQL As SQLServerHelper = New SQLServerHelper()

        Dim sqlQuery As String = "select top 1
Email,
Id
from [security].[AspNetUsers] where 
security.AspNetUsers.Id = @UserId"

        Using Connection = helperSQL.GetConnection(connectionString)
            Connection.Open()
            Using Command = New SqlCommand(sqlQuery, Connection)
                Command.Parameters.AddWithValue("@UserId", userId)
                ' ExecuteScalarAsync returns the first column of the first row, which is Email;
                ' the selected Id is not used. When there is no row it returns Nothing, which
                ' keeps the empty-string default.
                Dim scalarVal = Await Command.ExecuteScalarAsync()

                If scalarVal IsNot Nothing Then
                    UserName = CStr(scalarVal)
                End If
            End Using
        End Using

        Return UserName
    End Function

#End Region

End Class
