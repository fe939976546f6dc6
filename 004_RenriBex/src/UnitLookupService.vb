Public Class UnitLookupService
    Inherits LookupValueService

    Private ReadOnly _restUrl As String
    Private ReadOnly _apiToken As String
    Public Sub New(connectionString As String,
                   restUrl As String,
                   apiToken As String,
                   clientId As Integer,
                   locationId As Integer,
                   confidenceThreshold As Double,
                   parentLookupId As Integer)
        MyBase.New(connectionString, clientId, locationId, LookupTypes.Unit, confidenceThreshold, parentLookupId)
        _restUrl = restUrl
        _apiToken = apiToken
    End Sub
    ''' <summary>
    ''' Stub: it always reports no match with confidence 0 and only echoes lookupValue. The 100 ms
    ''' delay keeps the method asynchronous.
    ''' </summary>
    Public Overrides Async Function RentManagerLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        Dim lookupResult As New PopDocLookupResult
        lookupResult.IsSuccess = False
        lookupResult.ConfidenceScore = 0
        lookupResult.IsExternalValueStale = False
        lookupResult.ExternalEntityID = Nothing
        lookupResult.ExternalValue = Nothing
        lookupResult.Value = lookupValue
        Await Task.Delay(100)
        Return lookupResult
    End Function
    ''' <summary>
    ''' Same stub as the exact lookup: the fuzzy unit lookup never succeeds and reports confidence
    ''' 0.
    ''' </summary>
    Public Overrides Async Function RentManagerFuzzyLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        Dim lookupResult As New PopDocLookupResult
        lookupResult.IsSuccess = False
        lookupResult.ConfidenceScore = 0
        lookupResult.IsExternalValueStale = False
        lookupResult.ExternalEntityID = Nothing
        lookupResult.ExternalValue = Nothing
        lookupResult.Value = lookupValue
        Await Task.Delay(100)
        Return lookupResult
    End Function
End Class
