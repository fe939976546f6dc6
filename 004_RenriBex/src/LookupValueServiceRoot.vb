' Resolves a free-text value to a stored lookup record in the popdoc tables, scoped by the client,
' location and lookup type given at construction. Lookup runs a cascade of three stages. It tries
' an exact hash match (PopDocLookup), then a fuzzy score over every candidate row
' (PopDocFuzzyLookup), then the subclass's RentManagerFuzzyLookup, and stops at the first result
' that succeeded with a score above ConfidenceThreshold. Each popdoc query opens its own
' connection and turns an exception into a Message on an unsuccessful result instead of throwing.
' Subclasses must supply the Rent Manager lookups and may override either popdoc stage.
Imports FuzzySharp
Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

Public MustInherit Class LookupValueServiceRoot
    ''' <summary>
    ''' Subclasses supply these. Lookup's third stage calls only RentManagerFuzzyLookup, and its
    ''' result is accepted under the same success-and-threshold test as the popdoc stages.
    ''' </summary>
    Public MustOverride Function RentManagerLookup(lookupValue As String) As Task(Of PopDocLookupResult)
    Public MustOverride Function RentManagerFuzzyLookup(lookupValue As String) As Task(Of PopDocLookupResult)

    Public Sub New(connectionString As String, clientId As Integer, locationId As Integer, lookupType As LookupTypes, confidenceThreshold As Double, Optional logger As ILogger = Nothing)
        _ConnectionString = connectionString
        _ClientId = clientId
        _LocationId = locationId
        _LookupType = lookupType
        ' CInt rounds half to even, so a threshold of 80.5 becomes 80 and 81.5 becomes 82. Because
        ' Lookup compares with a strict greater-than, a threshold of 100 rejects even the exact
        ' match, which always scores 100.
        _ConfidenceThreshold = CInt(confidenceThreshold)
        ' With no logger given, errors are discarded, so the catch blocks never need a null check.
        _Logger = If(logger, NullLogger.Instance)
    End Sub

    Public ReadOnly Property ConnectionString As String
    Public ReadOnly Property ClientId As Integer
    Public ReadOnly Property LocationId As Integer
    Public ReadOnly Property LookupType As LookupTypes
    Public ReadOnly Property ConfidenceThreshold As Integer
    Public ReadOnly Property Logger As ILogger

    ''' <summary>
    ''' Returns the first stage whose result is both successful and scores above
    ''' ConfidenceThreshold, and sets Message to name that stage. If no stage qualifies, the default
    ''' result is returned with no Message set, so callers must check IsSuccess rather than Message.
    ''' </summary>
    Public Async Function Lookup(value As String) As Task(Of PopDocLookupResult)
        Dim response As New PopDocLookupResult
        Dim popDocLookupResponse As PopDocLookupResult
        Dim rmResponse As PopDocLookupResult
        Dim popDocResponse As PopDocLookupResult

        ' An empty value skips every query, so nothing is sent to the database or Rent Manager.
        If String.IsNullOrEmpty(value) Then
            response.Message = "Lookup values was false."
        Else
            'Look for a full match on the popdoc side
            popDocLookupResponse = Await Me.PopDocLookup(value)

            ' A failed exact lookup is still a default result, not Nothing, so reading IsSuccess
            ' and ConfidenceScore here is fine. Both sides of And are evaluated.
            If Not (popDocLookupResponse.IsSuccess And popDocLookupResponse.ConfidenceScore > ConfidenceThreshold) Then
                popDocResponse = Await Me.PopDocFuzzyLookup(value)
                If Not (popDocResponse.IsSuccess And popDocResponse.ConfidenceScore > ConfidenceThreshold) Then
                    ' Rent Manager is consulted only after both popdoc stages fail the threshold.
                    ' For example, a popdoc fuzzy best of 75 against a threshold of 80 falls
                    ' through to here.
                    rmResponse = Await Me.RentManagerFuzzyLookup(value)
                    If rmResponse.IsSuccess And rmResponse.ConfidenceScore > ConfidenceThreshold Then
                        response = rmResponse
                        response.Message = "Rent Manager lookup match."
                    End If
                Else
                    response = popDocResponse
                    response.Message = "PopDoc fuzzy lookup match."
                End If

            Else
                response = popDocLookupResponse
                response.Message = "PopDoc lookup match."
            End If
        End If

        ' A qualifying stage's result object is returned itself, with its Message overwritten.
        Return response
    End Function

    Public Overridable Async Function PopDocLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        Return Await RunPopDocLookup(lookupValue)
    End Function

    Public Overridable Async Function PopDocFuzzyLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        ' Passing a second argument selects the protected overload below. A NULL parent means
        ' every row of this type, client and location becomes a candidate.
        Return Await PopDocFuzzyLookup(lookupValue, Nothing)
    End Function

    ''' <summary>
    ''' Loads every candidate row and scores each one in memory with Fuzz.WeightedRatio against the
    ''' input. It returns the highest scorer, or a default unsuccessful result when there are no
    ''' rows. Cost grows with the number of lookup rows in scope.
    ''' </summary>
    Protected Async Function PopDocFuzzyLookup(lookupValue As String, Optional parentId As Integer? = Nothing) As Task(Of PopDocLookupResult)
        Dim response As New PopDocLookupResult
        Dim helper As New SQLServerHelper
        Try
            ' ExtendedLookup is fixed at 2 so callers can tell fuzzy hits apart from exact hits
            ' (0) and parent-fallback hits (1).
            Dim sql As String =
"
Declare @LookupTypeID int = (Select ID From [popdoc].[LookupType] Where [Key] = @LookupTypeKey);
Declare @NLookupValue nvarchar(750) = convert(nvarchar(720), @LookupValue);
Declare @ValueHash varbinary(20) = HASHBYTES('SHA1', @NLookupValue);

Select
	2 As [ExtendedLookup],
	L.[ID],
	0 As [Difference],
	L.[ExternalEntityID],
	L.[ExternalValue],
	L.[Value],
	Cast(IIF(DATEDIFF(day, L.[ExternalUpdatedOn], GETUTCDATE()) > 30, 1, 0) as bit) As IsExternalValueStale
From [popdoc].[Lookup] L
Where (@ParentID Is Null Or L.ParentID = @ParentID)
	And L.[LookupTypeID] = @LookupTypeID
	And L.[ClientID] = @ClientID
	And L.[LocationID] = @LocationID
"

            Dim matches As New List(Of PopDocLookupResult)
            Using cn As SqlConnection = helper.GetConnection(ConnectionString)
                cn.Open()
                Using cmd As SqlCommand = cn.CreateCommand()
                    cmd.CommandText = sql
                    ' The ParentID filter is skipped in SQL when DBNull is sent.
                    cmd.Parameters.AddWithValue("@ParentID", If(parentId.HasValue, parentId.Value, DBNull.Value))
                    cmd.Parameters.AddWithValue("@LookupValue", lookupValue)
                    cmd.Parameters.AddWithValue("@LookupTypeKey", LookupType.ToString)
                    cmd.Parameters.AddWithValue("@ClientID", Me.ClientId)
                    cmd.Parameters.AddWithValue("@LocationID", Me.LocationId)

                    Using rdr As SqlDataReader = Await cmd.ExecuteReaderAsync()
                        While rdr.Read
                            Dim result As New PopDocLookupResult
                            result.ExtendedLookup = Await rdr.GetFieldValueAsync(Of Integer)(rdr.GetOrdinal("ExtendedLookup"))
                            result.ID = Await rdr.GetFieldValueAsync(Of Integer)(rdr.GetOrdinal("ID"))
                            result.ExternalEntityID = Await rdr.GetFieldValueAsync(Of String)(rdr.GetOrdinal("ExternalEntityID"))
                            result.ExternalValue = Await rdr.GetFieldValueAsync(Of String)(rdr.GetOrdinal("ExternalValue"))
                            result.Value = Await rdr.GetFieldValueAsync(Of String)(rdr.GetOrdinal("Value"))
                            Dim value = lookupValue
                            Dim source = Await rdr.GetFieldValueAsync(Of String)(rdr.GetOrdinal("Value"))
                            ' Every row is marked successful whatever its score. Lookup's
                            ' threshold, not this method, decides acceptance.
                            result.ConfidenceScore = Fuzz.WeightedRatio(value, source)

                            result.IsSuccess = True
                            matches.Add(result)
                        End While
                    End Using
                End Using
                cn.Close()
            End Using

            ' OrderByDescending is stable, so on a score tie the row read first wins. Without an
            ' ORDER BY in the query, that read order is up to the server.
            If matches.Any Then
                response = matches.OrderByDescending(Function(x) x.ConfidenceScore).First
            End If
        Catch ex As Exception
            ' An exception discards any rows already scored, so a partial read never yields a
            ' match.
            response.Message = $"Exception occurred during PopDocFuzzyLookup caused by {ex.Message}"
            Logger.LogError(ex, "Exception occurred during PopDocLookup with parameters [{ParentID},{LookupValue},{LookupTypeKey},{ClientId},{LocationID}] caused by {Message}", parentId, lookupValue, LookupType.ToString, Me.ClientId, Me.LocationId, ex.Message)
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Finds a stored row whose ValueHash equals the SHA1 of the input, converted to nvarchar(720).
    ''' Only the first row returned is used, and a hit is given a fixed score of 100.
    ''' </summary>
    Protected Async Function RunPopDocLookup(lookupValue As String, Optional parentId As Integer? = Nothing) As Task(Of PopDocLookupResult)
        Dim response As New PopDocLookupResult
        Dim helper As New SQLServerHelper

        Try
            ' NOCOUNT keeps the table-variable insert from sending row counts ahead of the final
            ' select. The first branch returns the hash matches within the requested parent. If
            ' there are none and a parent was given, the second branch joins each same-hash row to
            ' the parents of same-hash rows. Since that set includes the row itself, this returns
            ' same-hash rows under any non-null parent, tagged ExtendedLookup 1.
            Dim sql As String =
"
SET NOCOUNT ON;
Declare @LookupTypeID int = (Select ID From [popdoc].[LookupType] Where [Key] = @LookupTypeKey);
Declare @NLookupValue nvarchar(750) = convert(nvarchar(720), @LookupValue);
Declare @ValueHash varbinary(20) = HASHBYTES('SHA1', @NLookupValue);

Declare @Results Table ([ExtendedLookup] int, [ID] int, [Difference] int, [ExternalEntityID] nvarchar(256), [ExternalValue] nvarchar(750), [Value] nvarchar(750), IsExternalValueStale bit)
Insert Into @Results
Select
	0 As [ExtendedLookup],
	L.[ID],
	0 As [Difference],
	L.[ExternalEntityID],
	L.[ExternalValue],
	L.[Value],
	Cast(IIF(DATEDIFF(day, L.[ExternalUpdatedOn], GETUTCDATE()) > 30, 1, 0) as bit) As IsExternalValueStale
From [popdoc].[Lookup] L
Where L.[ValueHash] = @ValueHash
	And (@ParentID Is Null Or L.ParentID = @ParentID)
	And L.[LookupTypeID] = @LookupTypeID
	And L.[ClientID] = @ClientID
	And L.[LocationID] = @LocationID

If Exists (Select 1 From @Results)
Begin
	Select * From @Results
End
Else
Begin
	Select
		1 As ExtendedLookup,
		L.[ID],
		0 As [Difference],
		L.[ExternalEntityID],
		L.[ExternalValue],
		L.[Value],
		Cast(IIF(DATEDIFF(day, L.[ExternalUpdatedOn], GETUTCDATE()) > 30, 1, 0) as bit) As IsExternalValueStale
	From [popdoc].[Lookup] L
		Inner Join (
			Select iL2.ParentID
			From [popdoc].[Lookup] iL2
			Where iL2.[ValueHash] = @ValueHash
				And iL2.[LookupTypeID] = @LookupTypeID
				And iL2.[ClientID] = @ClientID
				And iL2.[LocationID] = @LocationID
		) LP On L.ParentID = LP.ParentID
	Where L.[ValueHash] = @ValueHash
		And @ParentID Is Not Null
		And L.[LookupTypeID] = @LookupTypeID
		And L.[ClientID] = @ClientID
		And L.[LocationID] = @LocationID
End
"

            Using cn As SqlConnection = helper.GetConnection(ConnectionString)
                cn.Open()
                Using cmd As SqlCommand = cn.CreateCommand()
                    cmd.CommandText = sql
                    ' Sending DBNull makes both the optional parent filter and the second branch's
                    ' NOT NULL guard see no parent.
                    cmd.Parameters.AddWithValue("@ParentID", If(parentId.HasValue, parentId.Value, DBNull.Value))
                    cmd.Parameters.AddWithValue("@LookupValue", lookupValue)
                    cmd.Parameters.AddWithValue("@LookupTypeKey", LookupType.ToString)
                    cmd.Parameters.AddWithValue("@ClientID", Me.ClientId)
                    cmd.Parameters.AddWithValue("@LocationID", Me.LocationId)

                    Using rdr As SqlDataReader = Await cmd.ExecuteReaderAsync()
                        ' With several matches, the query has no ORDER BY, so which one is taken
                        ' is up to the server.
                        If rdr.Read Then
                            response.ExtendedLookup = Await rdr.GetFieldValueAsync(Of Integer)(rdr.GetOrdinal("ExtendedLookup"))
                            response.ID = Await rdr.GetFieldValueAsync(Of Integer)(rdr.GetOrdinal("ID"))
                            Dim difference = Await rdr.GetFieldValueAsync(Of Integer)(rdr.GetOrdinal("Difference"))
                            response.ExternalEntityID = Await rdr.GetFieldValueAsync(Of String)(rdr.GetOrdinal("ExternalEntityID"))
                            response.ExternalValue = Await rdr.GetFieldValueAsync(Of String)(rdr.GetOrdinal("ExternalValue"))
                            response.Value = Await rdr.GetFieldValueAsync(Of String)(rdr.GetOrdinal("Value"))
                            response.IsSuccess = True
                            ' A hash hit counts as certain, so the score is fixed at 100 and no
                            ' fuzzy scoring is done.
                            response.ConfidenceScore = 100
                        End If
                    End Using
                End Using
                cn.Close()
            End Using
        Catch ex As Exception
            ' The result keeps IsSuccess False, so Lookup moves on to the fuzzy stage instead of
            ' failing.
            response.Message = $"Exception occurred during PopDocLookup caused by {ex.Message}"
            Logger.LogError(ex, "Exception occurred during PopDocLookup with parameters [{ParentID},{LookupValue},{LookupTypeKey},{ClientId},{LocationID}] caused by {Message}", parentId, lookupValue, LookupType.ToString, Me.ClientId, Me.LocationId, ex.Message)
        End Try

        Return response
    End Function
End Class
