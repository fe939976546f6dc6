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
    ''' The unit whose name is exactly lookupValue, scored 100 like the vendor's exact match. When no
    ''' unit has that name, the result keeps its defaults and IsSuccess stays False.
    ''' </summary>
    Public Overrides Async Function RentManagerLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        Dim lookupResult As New PopDocLookupResult
        Dim units = Await Task.Run(Function() New Units().GetUnits(_restUrl, _apiToken, New Units.UnitFilterParms).ValueList)
        Dim unit = units?.FirstOrDefault(Function(u) u.Name = lookupValue)
        If unit IsNot Nothing Then
            lookupResult.IsSuccess = True
            lookupResult.ConfidenceScore = 100
            lookupResult.IsExternalValueStale = False
            lookupResult.ExternalEntityID = unit.UnitID
            lookupResult.ExternalValue = unit.Name
            lookupResult.Value = lookupValue
        End If
        Return lookupResult
    End Function
    ''' <summary>
    ''' Every unit's name is scored with WeightedRatio (0 to 100) and the best becomes the match.
    ''' With no units, IsSuccess stays False.
    ''' </summary>
    Public Overrides Async Function RentManagerFuzzyLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        Dim lookupResult As New PopDocLookupResult
        Dim units = Await Task.Run(Function() New Units().GetUnits(_restUrl, _apiToken, New Units.UnitFilterParms).ValueList)
        If units IsNot Nothing Then
            Dim bestMatchingUnit = units.Select(Function(u) New With {u.UnitID, u.Name, .ConfidenceScore = FuzzySharp.Fuzz.WeightedRatio(lookupValue, u.Name)}).
                                  OrderByDescending(Function(x) x.ConfidenceScore).First
            lookupResult.IsSuccess = True
            lookupResult.ConfidenceScore = bestMatchingUnit.ConfidenceScore
            lookupResult.IsExternalValueStale = False
            lookupResult.ExternalEntityID = bestMatchingUnit.UnitID
            lookupResult.ExternalValue = bestMatchingUnit.Name
            lookupResult.Value = lookupValue
        End If
        Return lookupResult
    End Function
End Class
