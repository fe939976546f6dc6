' Tracks a document-processing record (PopDoc) in SQL Server through its lifecycle.
' BeginPopDocProcess inserts the row, GetPendingPopDoc claims eligible rows by stamping Spooling,
' and GetSpooledPopDocItem loads one into a PopDocItem. AddPopDocProcessDetails records each step
' reached with a payload that ResumePopDocProcessAtStep can read back, and
' AddPopDocPendingApiEvent logs an external call. EndPopDocProcess closes the record, and
' ResetPopDocSpooling releases a claim. Enum values are matched by name against the [Key] columns
' of lookup tables, so enum names and stored keys must agree exactly.
Imports Microsoft.Data.SqlClient
Imports Alvinex.Core.Common
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports Newtonsoft.Json

''' <summary>
''' Holds no state between calls; every method builds its own SQLServerHelper and opens its own
''' connection, so methods can be called in any order that the data itself allows.
''' </summary>
Public Class PopDoc

#Region "Enums"
    Public Enum PopDocProcessor
        Infrrd
    End Enum
    Public Enum PopDocProcessorModel
        Invoice
    End Enum
    Public Enum PopDocSource
        PopDoc
        Infrrd
    End Enum
    ''' <summary>
    ''' Names are written to and read from PopDocStatus.[Key]; AddPopDocPendingApiEvent only ever
    ''' chooses Pending or Rejected, while the other values come from callers.
    ''' </summary>
    Public Enum PopDocStatus
        Pending
        SubjectToReview
        Revised
        ReadyForPublishing
        Published
        Rejected
    End Enum
    ''' <summary>
    ''' The order of these members means nothing to the queries: the order of steps comes from
    ''' PopDocStep.StepNumber per source, and each name is looked up as a [Key] scoped to one
    ''' PopDocSource.
    ''' </summary>
    Public Enum PopDocStep
        Start
        Preflight
        RequestSubmit
        RequestSubmitMock
        ResponsePending
        ResponsePendingMock
        ResponseReceived
        DataMatching
        Completed
    End Enum
#End Region

#Region "Models"
    ''' <summary>
    ''' Filled by GetSpooledPopDocItem; CurrentStepNumber holds a database StepNumber, not a
    ''' PopDocStep ordinal, and ExternalRequestID can be Nothing until an API event has been
    ''' recorded.
    ''' </summary>
    Public Class PopDocItem
        Public Property ID As Guid
        Public Property UserID As String
        Public Property Source As PopDocSource
        Public Property ClientID As Integer
        Public Property LocationID As Integer
        Public Property Processor As PopDocProcessor
        Public Property ProcessorModel As PopDocProcessorModel
        Public Property ExternalModelID As String
        Public Property Status As PopDocStatus
        Public Property Request As String
        Public Property ExternalRequestID As String
        Public Property IsComplete As Boolean
        Public Property CurrentStepNumber As Integer
        Public Property CreatedOn As DateTime
    End Class
#End Region

#Region "Functions"
    ''' <summary>
    ''' Resolves five enum keys to their integer IDs in one round trip, returned in the order
    ''' application, source, processor, model, status, which BeginPopDocProcess relies on. A SELECT
    ''' built only from scalar subqueries returns one row, so a key with no match comes back as NULL
    ''' in its column rather than as a missing row.
    ''' </summary>
    Public Function GetSourcesID(connectionString As String, applicationKey As Application, popDocSourceKey As PopDocSource, processorKey As PopDocProcessor, processorModelKey As PopDocProcessorModel, statusKey As PopDocStatus) As (Integer, Integer, Integer, Integer, Integer)
        Dim sql As String
        Dim sHelper As New SQLServerHelper
        Dim applicationId As Integer = 0
        Dim popDocSourceId As Integer = 0
        Dim processorId As Integer = 0
        Dim processorModelId As Integer = 0
        Dim statusId As Integer = 0
        sql = "Select
(Select ID From [dbo].[Application] Where [Key] = '{0}') As ApplicationID,
(Select ID From [popdoc].[PopDocSource] Where [Key] = '{1}') As PopDocSourceID,
(Select ID From [popdoc].[Processor] Where [Key] = '{2}') As ProcessorID,
(Select ID From [popdoc].[ProcessorModel] Where [Key] = '{3}') As ProcessorModelID,
(Select ID From [popdoc].[PopDocStatus] Where [Key] = '{4}') As PopDocStatusID
"

        Using sqlConnection = sHelper.GetConnection(connectionString)
            ' String.Format turns each enum into its name, so the key sent for statusKey is the
            ' same as for the ones with an explicit ToString.
            Using rdr = sHelper.GetDataReader(sqlConnection, String.Format(sql, applicationKey.ToString, popDocSourceKey.ToString, processorKey.ToString, processorModelKey.ToString, statusKey))
                If rdr.Read Then
                    applicationId = rdr.GetInt32(0)
                    popDocSourceId = rdr.GetInt32(1)
                    processorId = rdr.GetInt32(2)
                    processorModelId = rdr.GetInt32(3)
                    statusId = rdr.GetInt32(4)
                Else
                    Throw New ApplicationException(String.Format("Could not load Application ['{0}'], PopDocSource ['{1}'], Processor ['{2}'], Processor Model ['{3}'], Status ['{4}'] by Keys", applicationKey, popDocSourceKey, processorKey, processorModelKey, statusKey))
                End If
            End Using
        End Using

        Return New ValueTuple(Of Integer, Integer, Integer, Integer, Integer)(applicationId, popDocSourceId, processorId, processorModelId, statusId)
    End Function

    Public Function GetPopDocSourceStepID(connectionString As String, popDocSource As PopDocSource, popDocStep As PopDocStep) As Guid
        Dim sHelper As New SQLServerHelper
        Dim sql As String = String.Format("Declare @PopDocSourceID int = (Select ID From [popdoc].[PopDocSource] PDSR Where PDSR.[Key] = '{0}');
Select ID From [popdoc].[PopDocStep] PDS Where PDS.PopDocSourceID = @PopDocSourceID and [Key] = '{1}'", popDocSource, popDocStep)
        Return sHelper.ExecuteScalar(Of Guid)(connectionString, sql)
    End Function
    ''' <summary>
    ''' The caller supplies the GUID so the same ID can be passed to every later call. The new row
    ''' has no CompletedOn, no Spooling and no detail rows, so GetPendingPopDoc treats it as
    ''' eligible for whatever step it is asked about.
    ''' </summary>
    Public Sub BeginPopDocProcess(popDocTransactionID As Guid, connectionString As String, userID As String, clientID As Integer, locationID As Integer, applicationKey As Application, sourceKey As PopDocSource, processorKey As PopDocProcessor, processorModelKey As PopDocProcessorModel, statusKey As PopDocStatus, requestJson As String)
        Dim sql As String
        Dim sHelper As New SQLServerHelper
        Dim sourcesID = GetSourcesID(connectionString, applicationKey, sourceKey, processorKey, processorModelKey, statusKey)

        sql = String.Format("Insert Into [popdoc].[PopDoc] (ID, UserID, ClientID, LocationID, ApplicationID, PopDocSourceID, ProcessorID, ProcessorModelID, PopDocStatusID, Request)
                Values ('{0}', '{1}', {2}, {3}, {4}, {5}, {6}, {7}, {8}, '{9}')",
            popDocTransactionID,
            sHelper.PrepareStringForSQL(userID),
            clientID,
            locationID,
            sourcesID.Item1,
            sourcesID.Item2,
            sourcesID.Item3,
            sourcesID.Item4,
            sourcesID.Item5,
           sHelper.PrepareStringForSQL(requestJson)
        )
        sHelper.ExecuteSQLStatement(connectionString, sql)
    End Sub
    ''' <summary>
    ''' Returns the name of the highest-numbered step recorded in the details. DESC ordering puts
    ''' the NULL StepNumber of a detail-less join last, and when no detail exists ISNULL falls back
    ''' to the lowest active step of the source. For example, with details at steps 1 and 3 the name
    ''' of step 3 is returned.
    ''' </summary>
    Public Function GetPopDocCurrentStep(connectionString As String, popDocID As Guid) As String
        Dim sHelper As New SQLServerHelper
        Dim sql As String = String.Format("
Select Top 1
	ISNULL(PDST.[Name], (Select Top 1 iPDST.[Name] From [popdoc].[PopDocStep] iPDST Where iPDST.PopDocSourceID = PD.PopDocSourceID And iPDST.Active = 1 Order By iPDST.StepNumber Asc))
From [popdoc].[PopDoc] PD
	Left Join [popdoc].[PopDocDetail] PDD on PD.ID = PDD.PopDocID
	Left Join [popdoc].[PopDocStep] PDST on PDD.PopDocStepID = PDST.ID
Where PD.ID = '{0}'
Order By PDST.StepNumber Desc", popDocID)
        Return sHelper.ExecuteScalar(Of String)(connectionString, sql)
    End Function
    ''' <summary>
    ''' Claims work for a worker at one step. A row qualifies when it is incomplete, matches the
    ''' application and source, and has not been spooled in the last 120 minutes. It must also
    ''' either have no detail rows, or have a detail at the given step and none at a higher active
    ''' step. For example, if the step is number 3, a PopDoc with details at 2 and 3 qualifies,
    ''' while one with details at 3 and 4 (active) does not.
    ''' </summary>
    Public Function GetPendingPopDoc(connectionString As String, applicationKey As Application, popDocSource As PopDocSource, popDocStep As PopDocStep) As IList(Of Guid)
        Dim resp As New List(Of Guid)
        Dim sql As String
        Dim sHelper As New SQLServerHelper
        Dim id As Guid = Guid.NewGuid()

        ' All claimed IDs get the same @Now stamp, so a claim that is neither completed nor reset
        ' becomes eligible again after 120 minutes. The primary key on @Pending keeps each ID once
        ' even though the left join can yield several detail rows.
        sql = "Declare @Now DateTime = GetUTCDate();
Declare @ApplicationID int = (Select ID From [dbo].[Application] Where [Key] = '{0}');
Declare @PopDocSourceID int = (Select ID From [popdoc].[PopDocSource] Where [Key] = '{1}');
Declare @PopDocStepID uniqueidentifier, @StepNumber int;
Declare @Pending As Table (ID uniqueidentifier primary key);

Select @PopDocStepID = ID, @StepNumber = StepNumber From [popdoc].[PopDocStep] Where PopDocSourceID = @PopDocSourceID And [Key] = '{2}';

Insert @Pending
Select Distinct(PD.ID) As ID From [popdoc].[PopDoc] PD
Left Join [popdoc].PopDocDetail PDD On PD.ID = PDD.PopDocID
	Where PD.CompletedOn Is Null
        And PD.ApplicationID = @ApplicationID
        And PD.PopDocSourceID = @PopDocSourceID
        And ((PDD.PopDocStepID = @PopDocStepID And Not Exists (Select iPDD.ID From [popdoc].[PopDocDetail] iPDD Inner Join [popdoc].[PopDocStep] iPDST On iPDD.PopDocStepID = iPDST.ID Where iPDD.PopDocID = PD.ID And iPDST.Active = 1 And iPDST.StepNumber > @StepNumber)) Or PDD.ID Is Null)
		And (PD.Spooling Is Null OR PD.Spooling < DATEADD(minute, -120, GetUtcDate()));

Update [popdoc].[PopDoc]
	Set Spooling = @Now
From @Pending P
	Inner Join [popdoc].PopDoc On [popdoc].[PopDoc].ID = P.ID;

Select ID From @Pending
"
        Using sqlConnection = sHelper.GetConnection(connectionString)
            Using rdr = sHelper.GetDataReader(sqlConnection, String.Format(sql, applicationKey, popDocSource, popDocStep))
                While rdr.Read()
                    resp.Add(rdr.GetGuid(0))
                End While
            End Using
        End Using
        Return resp
    End Function
    ''' <summary>
    ''' Stamps a single row as claimed, which keeps it out of GetPendingPopDoc results for the next
    ''' 120 minutes.
    ''' </summary>
    Public Sub SpoolPopDocItem(connectionString As String, popDocId As Guid)
        Dim sql As String
        Dim sHelper As New SQLServerHelper

        sql = String.Format("Update [popdoc].[PopDoc] Set Spooling = GetUtcDate() Where ID = '{0}'", popDocId)
        sHelper.ExecuteSQLStatement(connectionString, sql)
    End Sub
    ''' <summary>
    ''' Returns Nothing when the ID is unknown or when any of the four inner joins finds no lookup
    ''' row. CurrentStepNumber is the lowest active step of the source when there are no details;
    ''' otherwise it is the highest step among recorded details, whether or not that step is active.
    ''' </summary>
    Public Function GetSpooledPopDocItem(connectionString As String, popDocId As Guid) As PopDocItem
        Dim resp As PopDocItem = Nothing
        Dim sql As String
        Dim sHelper As New SQLServerHelper

        sql = "
Select PD.ID,
    PDSR.[Key],
    PDP.[Key],
    PDPM.[Key],
    PDS.[Key],
    PD.ClientID,
    PD.LocationID,
    PD.UserID,
    PD.Request,
    PD.ExternalRequestID,
    PDPM.ExternalModelID,
    PD.CreatedOn,
    Cast(IIF(PD.CompletedOn Is Null, 0, 1) as bit) As IsComplete,
	Case
		When Not Exists (Select iPDD.PopDocID From [popdoc].[PopDocDetail] iPDD Where iPDD.PopDocID = PD.ID) Then
			(Select Min(iPDST.StepNumber) From [popdoc].[PopDocStep] iPDST Where iPDST.PopDocSourceID = PDSR.ID And iPDST.Active = 1)
		Else
			(Select Max(iPDST.StepNumber) From [popdoc].[PopDocDetail] iPDD Inner Join [popdoc].[PopDocStep] iPDST On iPDD.PopDocStepID = iPDST.ID Where iPDD.PopDocID = PD.ID)
	End As CurrentStepNumber
From [popdoc].[PopDoc] PD
    Inner Join [popdoc].[PopDocSource] PDSR On PD.PopDocSourceID = PDSR.ID
    Inner Join [popdoc].[Processor] PDP On PD.ProcessorID = PDP.ID
    Inner Join [popdoc].[ProcessorModel] PDPM On PD.ProcessorModelID = PDPM.ID
    Inner Join [popdoc].[PopDocStatus] PDS On PD.PopDocStatusID = PDS.ID
Where PD.ID = '{0}'
"
        Using sqlConnection = sHelper.GetConnection(connectionString)
            Using rdr = sHelper.GetDataReader(sqlConnection, String.Format(sql, popDocId))
                If rdr.Read Then
                    resp = New PopDocItem
                    resp.ID = rdr.GetGuid(0)
                    ' Enum.Parse without ignoreCase needs each stored key to equal an enum name
                    ' exactly, otherwise it throws ArgumentException.
                    resp.Source = System.Enum.Parse(GetType(PopDocSource), rdr.GetString(1))
                    resp.Processor = System.Enum.Parse(GetType(PopDocProcessor), rdr.GetString(2))
                    resp.ProcessorModel = System.Enum.Parse(GetType(PopDocProcessorModel), rdr.GetString(3))
                    resp.Status = System.Enum.Parse(GetType(PopDocStatus), rdr.GetString(4))
                    resp.ClientID = rdr.GetInt32(5)
                    resp.LocationID = rdr.GetInt32(6)
                    resp.UserID = rdr.GetString(7)
                    resp.Request = rdr.GetString(8)
                    ' ExternalRequestID is only written by AddPopDocPendingApiEvent, so it is read
                    ' tolerantly, while the other columns use getters that expect a value.
                    resp.ExternalRequestID = rdr.ValueOrDefault(Of String)(9)
                    resp.ExternalModelID = rdr.GetString(10)
                    resp.CreatedOn = rdr.GetDateTime(11)
                    resp.IsComplete = rdr.GetBoolean(12)
                    resp.CurrentStepNumber = rdr.GetInt32(13)
                End If
            End Using
        End Using
        Return resp
    End Function
    ''' <summary>
    ''' Reads back the most recent PredecessorPayload that AddPopDocProcessDetails stored for this
    ''' PopDoc and step, newest by CreatedOn, and deserializes it with the caller's settings.
    ''' </summary>
    Public Function ResumePopDocProcessAtStep(Of TRequest)(connectionString As String, popDocTransactionID As Guid, popDocSource As PopDocSource, popDocStep As PopDocStep, serializerSettings As JsonSerializerSettings) As TRequest
        Dim sHelper As New SQLServerHelper
        Dim sourceStepID As Guid = GetPopDocSourceStepID(connectionString, popDocSource, popDocStep)
        Dim sql As String = String.Format("Select Top 1 PredecessorPayload From [popdoc].[PopDocDetail] Where PopDocID = '{0}' And PopDocStepID = '{1}' Order By CreatedOn Desc", popDocTransactionID, sourceStepID)
        Dim predecessorJson As String = sHelper.ExecuteScalar(Of String)(connectionString, sql)
        If Not String.IsNullOrEmpty(predecessorJson) Then
            Return JsonConvert.DeserializeObject(Of TRequest)(predecessorJson, serializerSettings)
        End If
        ' In a generic function Nothing is the default of TRequest, so a value type gets its zero
        ' value rather than null when no payload exists.
        Return Nothing
    End Function
    ''' <summary>
    ''' Setting CompletedOn takes the row out of GetPendingPopDoc for good and makes
    ''' GetSpooledPopDocItem report IsComplete; the status is resolved by key inside the same batch,
    ''' and Response is written as an empty JSON object.
    ''' </summary>
    Public Async Function EndPopDocProcess(connectionString As String, popDocItem As PopDocItem, popDocStatus As PopDocStatus, Optional logger As ILogger = Nothing) As Task(Of Guid)
        Dim sql As String
        Dim sHelper As New SQLServerHelper

        logger = If(logger, NullLogger.Instance)
        Dim _SerializerSettings As New JsonSerializerSettings()
        _SerializerSettings.ContractResolver = New Serialization.CamelCasePropertyNamesContractResolver()
        Dim json As String = "{}"


        sql = "
Declare @PopDocStatusID int = (Select PDS.ID From  [popdoc].[PopDocStatus] PDS Where PDS.[Key] = '" & popDocStatus.ToString() & "');
Update [popdoc].[PopDoc] 
	Set CompletedOn = GetUtcDate(),
		PopDocStatusID = @PopDocStatusID,
        Response = '" & sHelper.PrepareStringForSQL(json) & "'Where ID = '" & popDocItem.ID.ToString() & "'"

        Await sHelper.ExecuteSQLStatementAsync(connectionString, sql)
        Return popDocItem.ID
    End Function

    ''' <summary>
    ''' Changes only the status and leaves CompletedOn and Spooling untouched. As an Async Sub it
    ''' returns to the caller at its Await, so callers cannot wait for the update to finish.
    ''' </summary>
    Public Async Sub SetPopDocStatus(connectionString As String, popDocItem As PopDocItem, popDocStatus As PopDocStatus, Optional logger As ILogger = Nothing)
        Dim sql As String
        Dim sHelper As New SQLServerHelper
        Dim jobHelper As New C2MJobHelper
        logger = If(logger, NullLogger.Instance)
        Dim _SerializerSettings As New JsonSerializerSettings()
        _SerializerSettings.ContractResolver = New Serialization.CamelCasePropertyNamesContractResolver()
        sql = "
Declare @PopDocStatusID int = (Select PDS.ID From  [popdoc].[PopDocStatus] PDS Where PDS.[Key] = '" & popDocStatus.ToString() & "');
Update [popdoc].[PopDoc] 
	Set PopDocStatusID = @PopDocStatusID Where ID = '" & popDocItem.ID.ToString() & "'"

        Await sHelper.ExecuteSQLStatementAsync(connectionString, sql)
    End Sub

    ''' <summary>
    ''' A new detail row at a higher StepNumber becomes the PopDoc's current step for
    ''' GetPendingPopDoc, GetPopDocCurrentStep and GetSpooledPopDocItem. Its payload is what
    ''' ResumePopDocProcessAtStep returns for the same step. The insert sets neither ID nor
    ''' CreatedOn, so it depends on the table to fill them.
    ''' </summary>
    Public Async Function AddPopDocProcessDetails(connectionString As String, popDocTransactionID As Guid, popDocSource As PopDocSource, popDocStep As PopDocStep, actionName As String, predecessorPayloadJson As String) As Task
        Dim sql As String
        Dim sHelper As New SQLServerHelper
        Dim sourceStepID As Guid = GetPopDocSourceStepID(connectionString, popDocSource, popDocStep)
        sql = String.Format("Insert Into [popdoc].[PopDocDetail] (PopDocID, PopDocStepID, ActionName, PredecessorPayload)
Values ('{0}', '{1}', '{2}', '{3}')", popDocTransactionID, sourceStepID, sHelper.PrepareStringForSQL(actionName), sHelper.PrepareStringForSQL(predecessorPayloadJson))
        Await sHelper.ExecuteSQLStatementAsync(connectionString, sql)

    End Function
    ''' <summary>
    ''' Copies identity fields from the PopDoc row into ApiEvent through INSERT...SELECT, so no
    ''' event is written if the PopDoc ID does not exist. The same batch then sets the status to
    ''' Pending on success or Rejected on failure and stores the external request ID that
    ''' GetSpooledPopDocItem later reads.
    ''' </summary>
    Public Async Function AddPopDocPendingApiEvent(connectionString As String, popDocTransactionID As Guid, requestJson As String, responseJson As String, externalRequestId As String, isSuccess As Boolean) As Task
        Dim sHelper As New SQLServerHelper
        Dim sql As String = "
INSERT INTO [popdoc].[ApiEvent]
           ([ID]
           ,[UserID]
           ,[ClientID]
           ,[LocationID]
           ,[ProcessorID]
           ,[ProcessorModelID]
           ,[Request]
           ,[Response]
           ,[ExternalRequestID]
           ,[IsSuccess]
           )
SELECT
    PD.[ID],
    PD.[UserID],
    PD.[ClientID],
    PD.[LocationID],
    PD.[ProcessorID],
    PD.[ProcessorModelID],
    '" & sHelper.PrepareStringForSQL(requestJson) & "',
    '" & sHelper.PrepareStringForSQL(responseJson) & "',
    '" & sHelper.PrepareStringForSQL(externalRequestId) & "',
    " & If(isSuccess, "1", "0") & "
FROM [popdoc].[PopDoc] PD
WHERE PD.[ID] = '" & popDocTransactionID.ToString & "';

Declare @StatusID int = (Select PDS.ID From [popdoc].[PopDocStatus] PDS Where PDS.[Key] = '" & If(isSuccess, PopDocStatus.Pending, PopDocStatus.Rejected).ToString & "');
Update [PopDoc].[PopDoc]
    Set PopDocStatusID = @StatusID,
        ExternalRequestID = '" & sHelper.PrepareStringForSQL(externalRequestId) & "'
WHERE ID = '" & popDocTransactionID.ToString & "';
"

        Await sHelper.ExecuteSQLStatementAsync(connectionString, sql)
    End Function

    ''' <summary>
    ''' Clearing Spooling makes the row eligible for GetPendingPopDoc at once instead of after the
    ''' 120-minute window; as an Async Sub, its completion cannot be awaited by the caller.
    ''' </summary>
    Public Async Sub ResetPopDocSpooling(connectionString As String, popDocTransactionID As Guid)
        Dim sHelper As New SQLServerHelper
        Dim sql As String = String.Format("Update [popdoc].[PopDoc] Set Spooling = Null Where ID = '{0}'", popDocTransactionID)
        Await sHelper.ExecuteSQLStatementAsync(connectionString, sql)
    End Sub
#End Region

End Class
