' Records mail jobs in the C2MJob table and reads those records back. Each record links a job ID
' to its recipient, application, send-mail source, send request, user and client. SaveJobsQueue
' collects jobs in memory through QueueJob and writes them all when Run is called, while SaveJob
' writes a single job immediately. Each public method has a connection-string overload and a
' DbBridgeConnectionParams overload, and both call one private method, passing Nothing for the
' parameter they lack. Reads send the job IDs to SQL Server as JSON and join on them with
' OPENJSON.
Imports Alvinex.Core.Common
Imports Newtonsoft.Json
Imports Microsoft.Data.SqlClient

Public Class C2MJobHelper

    ''' <summary>
    ''' Nothing is written before Run. The application, source, send request, user and client given
    ''' to the constructor apply to every queued job.
    ''' </summary>
    Public Class SaveJobsQueue
        Private Class QueueItem
            Public Property JobID As Integer
            Public Property RecipientID As Guid
            Public Property ExternalRecipientID As String
        End Class
        Private Property Queue As List(Of QueueItem)
        Private Property ApplicationKey As Application
        Private Property SendMailSourceKey As SendMail.SendMailSource
        Private Property SendMailID As Guid
        Private Property UserID As String
        Private Property ClientID As Integer
        Private Property ConnectionString As String

        Public Sub New(ConnectionString As String, ApplicationKey As Application, SendMailSourceKey As SendMail.SendMailSource, SendMailID As Guid, UserID As String, ClientID As Integer)
            Me.ConnectionString = ConnectionString
            Me.ApplicationKey = ApplicationKey
            Me.SendMailSourceKey = SendMailSourceKey
            Me.SendMailID = SendMailID
            Me.UserID = UserID
            Me.ClientID = ClientID

            Me.Queue = New List(Of QueueItem)()
        End Sub

        Public Sub QueueJob(JobID As Integer, RecipientID As Guid, ExternalRecipientID As String)
            Queue.Add(New QueueItem() With {
                .JobID = JobID,
                .RecipientID = RecipientID,
                .ExternalRecipientID = ExternalRecipientID
            })
        End Sub

        Public Function Run() As Boolean
            Dim SQLServerHelper As New SQLServerHelper

            Dim SendMail As New SendMail
            ' Keys are resolved to database IDs once per Run: Item1 is the application ID and
            ' Item2 is the source ID.
            Dim SendMailSourcesID = SendMail.GetSourcesID(ConnectionString, ApplicationKey, SendMailSourceKey)
            Dim ApplicationID = SendMailSourcesID.Item1
            Dim SendMailSourceID = SendMailSourcesID.Item2

            ' Each batch loads its rows into a table variable. MERGE then inserts only job IDs not
            ' yet in C2MJob, and the closing SELECT counts the C2MJob rows that match the batch's
            ' IDs, so jobs saved earlier also count as saved. String.Format fills {0} with the row
            ' tuples, so any brace added to this SQL text must be doubled.
            Dim SQL As String = "
Declare @Jobs AS Table (
        [C2MJobID] int NOT NULL,
		[RecipientID] uniqueidentifier NOT NULL,
        [ExternalRecipientID] nvarchar(250) NULL,
		[ApplicationID] int NOT NULL,
		[SendMailSourceID] int NOT NULL,
		[SendMailID] uniqueidentifier NULL,
		[CreatedOn] DateTime default (GetUTCDate()),
		[UserID] nvarchar(450) NULL,
		[ClientID] int NOT NULL
);

INSERT INTO @Jobs (C2MJobID, RecipientID, ExternalRecipientID, ApplicationID, SendMailSourceID, SendMailID, UserID, ClientID) VALUES {0};

MERGE C2MJob JobsTarget
USING @Jobs As JobsSource
    ON JobsSource.C2MJobID = JobsTarget.C2MJobID
WHEN NOT MATCHED BY TARGET
	THEN INSERT (C2MJobID, RecipientID, ExternalRecipientID, ApplicationID, SendMailSourceID, SendMailID, UserID, ClientID)
            VALUES (JobsSource.C2MJobID, JobsSource.RecipientID, JobsSource.ExternalRecipientID, JobsSource.ApplicationID, JobsSource.SendMailSourceID, JobsSource.SendMailID, JobsSource.UserID, JobsSource.ClientID);

SELECT COUNT(JT.C2MJobID) FROM C2MJob JT
    INNER JOIN @Jobs JS on JT.C2MJobID = JS.C2MJobID;
"

            Dim RowsSaved As Integer

            ' 1000 rows per batch matches SQL Server's limit on row value expressions in a single
            ' INSERT ... VALUES.
            For Each BatchedJobs In Queue.Batch(1000)
                ' _ConnectionString is the backing field of the ConnectionString auto-property, so
                ' it holds the value passed to the constructor.
                Using SqlConnection As New SqlConnection(_ConnectionString)
                    ' Each queued job becomes one tuple, with values in the same column order as
                    ' the INSERT list in SQL. For example, job 42 gives (42, its recipient GUID in
                    ' quotes, the external ID as PrepareStringNullOrEmpty renders it, application
                    ' ID, source ID, quoted send-mail ID, quoted user, client ID).
                    Dim BatchSQL As String = String.Format(SQL, String.Join(",", BatchedJobs.Select(Function(x) $"({x.JobID}, '{x.RecipientID}', {SQLServerHelper.PrepareStringNullOrEmpty(x.ExternalRecipientID)}, {ApplicationID}, {SendMailSourceID}, '{SendMailID}', '{SQLServerHelper.PrepareStringForSQL(Me.UserID)}', {Me.ClientID})")))

                    SqlConnection.Open()

                    Dim SqlCommand As New SqlCommand(BatchSQL, SqlConnection)
                    ' ExecuteScalar returns the first column of the first row. That is the count
                    ' from the closing SELECT, because the INSERT and MERGE produce no result set.
                    Dim RowsOutput = SqlCommand.ExecuteScalar()

                    If RowsOutput IsNot DBNull.Value And RowsOutput IsNot Nothing Then
                        RowsSaved += CInt(RowsOutput)
                    End If
                    SqlConnection.Close()
                End Using
            Next

            ' True only when the counts summed over all batches equal the number of queued jobs.
            Return RowsSaved = Queue.Count
        End Function
    End Class

    Public Function GetRecipientsForJobs(ConnectionString As String, JobIDs As IList(Of Integer)) As DataTable
        Return GetRecipientsForJobs(ConnectionString, Nothing, JobIDs)
    End Function

    Public Function GetRecipientsForJobs(BridgeParams As DbBridgeConnectionParams, JobIDs As IList(Of Integer)) As DataTable
        Return GetRecipientsForJobs(Nothing, BridgeParams, JobIDs)
    End Function

    ''' <summary>
    ''' Job IDs are serialised as JSON, so IDs 5 and 9 become [{"ID":5},{"ID":9}], and OPENJSON
    ''' turns that into rows to join on. An ID with no C2MJob row returns no row. SourceKey is the
    ''' Key of the matching SendMailSource.
    ''' </summary>
    Private Function GetRecipientsForJobs(ConnectionString As String, BridgeParams As DbBridgeConnectionParams, JobIDs As IList(Of Integer)) As DataTable
        Dim DataProvider As New DataProvider

        Dim SQL As String = $"DECLARE @C2MJobIDs nvarchar(max);SET @C2MJobIDs = '{JsonConvert.SerializeObject(JobIDs.Select(Function(x) New With {.ID = x}))}';SELECT J.C2MJobID, RecipientID, ExternalRecipientID, ApplicationID, SendMailSourceID, SMS.[Key] As SourceKey FROM C2MJob J   INNER JOIN SendMailSource SMS ON J.SendMailSourceID = SMS.ID   INNER JOIN OPENJSON(@C2MJobIDs) WITH ( ID Integer '$.ID') AS iJ ON J.C2MJobID = iJ.ID"

        Return DataProvider.GetDataTable(ConnectionString, BridgeParams, SQL)
    End Function

    Public Function GetJobsSendMailInfo(ConnectionString As String, JobIDs As IList(Of Integer)) As DataTable
        Return GetJobsSendMailInfo(ConnectionString, Nothing, JobIDs)
    End Function

    Public Function GetJobsSendMailInfo(BridgeParams As DbBridgeConnectionParams, JobIDs As IList(Of Integer)) As DataTable
        Return GetJobsSendMailInfo(Nothing, BridgeParams, JobIDs)
    End Function

    ''' <summary>
    ''' Uses the same JSON join, but reaches SendMail through SendMailID and returns the send
    ''' request's ID, creation time and location for each job. The inner join leaves out jobs whose
    ''' SendMailID has no SendMail row.
    ''' </summary>
    Private Function GetJobsSendMailInfo(ConnectionString As String, BridgeParams As DbBridgeConnectionParams, JobIDs As IList(Of Integer)) As DataTable
        Dim DataProvider As New DataProvider

        Dim SQL As String = $"DECLARE @C2MJobIDs nvarchar(max);SET @C2MJobIDs = '{JsonConvert.SerializeObject(JobIDs.Select(Function(x) New With {.ID = x}))}';SELECT J.C2MJobID, SM.ID, SM.CreatedOn, SM.LocationID FROM C2MJob J   INNER JOIN SendMail SM ON J.SendMailID = SM.ID   INNER JOIN OPENJSON(@C2MJobIDs) WITH ( ID Integer '$.ID') AS iJ ON J.C2MJobID = iJ.ID"

        Return DataProvider.GetDataTable(ConnectionString, BridgeParams, SQL)
    End Function

    Public Sub SaveJob(ConnectionString As String, JobID As Integer, RecipientID As Guid, ExternalRecipientID As String, ApplicationKey As Application, SendMailSourceKey As SendMail.SendMailSource, SendMailID As Guid, UserID As String, ClientID As Integer)
        SaveJob(ConnectionString, Nothing, JobID, RecipientID, ExternalRecipientID, ApplicationKey, SendMailSourceKey, SendMailID, UserID, ClientID)
    End Sub
    Public Sub SaveJob(BridgeParams As DbBridgeConnectionParams, JobID As Integer, RecipientID As Guid, ExternalRecipientID As String, ApplicationKey As Application, SendMailSourceKey As SendMail.SendMailSource, SendMailID As Guid, UserID As String, ClientID As Integer)
        SaveJob(Nothing, BridgeParams, JobID, RecipientID, ExternalRecipientID, ApplicationKey, SendMailSourceKey, SendMailID, UserID, ClientID)
    End Sub

    ''' <summary>
    ''' Source IDs are looked up through the bridge only when ConnectionString is Nothing, which
    ''' matches the parameter the public overloads filled. Unlike SaveJobsQueue.Run, this is a plain
    ''' INSERT with no existence check.
    ''' </summary>
    Private Sub SaveJob(ConnectionString As String, BridgeParams As DbBridgeConnectionParams, JobID As Integer, RecipientID As Guid, ExternalRecipientID As String, ApplicationKey As Application, SendMailSourceKey As SendMail.SendMailSource, SendMailID As Guid, UserID As String, ClientID As Integer)
        Dim SQLServerHelper As New SQLServerHelper
        Dim DataProvider As New DataProvider

        Dim SendMail As New SendMail
        Dim SendMailSourcesID = If(ConnectionString Is Nothing, SendMail.GetSourcesID(BridgeParams, ApplicationKey, SendMailSourceKey), SendMail.GetSourcesID(ConnectionString, ApplicationKey, SendMailSourceKey))
        Dim ApplicationID = SendMailSourcesID.Item1
        Dim SendMailSourceID = SendMailSourcesID.Item2

        Dim SQL As String = $"INSERT INTO C2MJob (C2MJobID, RecipientID, ExternalRecipientID, ApplicationID, SendMailSourceID, SendMailID, UserID, ClientID)" &
                       $"VALUES ({JobID}, '{RecipientID}', {SQLServerHelper.PrepareStringNullOrEmpty(ExternalRecipientID)}, {ApplicationID}, {SendMailSourceID}, '{SendMailID}', '{SQLServerHelper.PrepareStringForSQL(UserID)}', {ClientID})"

        DataProvider.ExecuteSQLStatement(ConnectionString, BridgeParams, SQL)
    End Sub
End Class
