' Resolves a free-text address to a property ID in an external property system, reached through a
' REST URL and API token that are set once in the constructor. RentManagerLookup first tries an
' exact address search. Only when that does not give a single property does it try a semi-exact
' search that scores which address fields matched. A hit from either search is reported with
' confidence 100 and the property's stored address. RentManagerFuzzyLookup instead gathers
' candidates from a fuzzy search, fetches their addresses and ranks them by string similarity to
' the input, while every path parses the text first and returns a default result when the format
' is not valid.
Imports FuzzySharp
Imports KellermanSoftware.AddressParser


Public Class PropertyLookupService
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
        MyBase.New(connectionString, clientId, locationId, LookupTypes.Property, confidenceThreshold, parentLookupId)
        _restUrl = restUrl
        _apiToken = apiToken
    End Sub
    ''' <summary>
    ''' Parses free text into an Address; AddressLine1 goes into Street and Region into State. Callers
    ''' skip the lookup when the format is not valid.
    ''' </summary>
    Private Function ExtractAddress(addressStr As String) As (isValid As Boolean, parsedAddress As Address)
        Const companyName As String = "YOUR_LICENSE_COMPANY"
        Const cpqKey As String = "YOUR_LICENSE_KEY"
        Dim ap As New AddressParser(companyName, cpqKey)
        Dim addr = ap.ParseAddress(addressStr)
        Dim addrObj As New Address With {
            .Street = addr.AddressLine1,
            .City = addr.City,
            .State = addr.Region,
            .PostalCode = addr.PostalCode
        }
        ' The Address is built even when the format is invalid, so callers must check isValid
        ' before using it.
        Return (addr.IsValidAddressFormat, addrObj)
    End Function
    ''' <summary>
    ''' Returns the property ID only when the exact search yields exactly one property; no results
    ''' or several hits both give 0, which RentManagerLookup treats as no match.
    ''' </summary>
    Private Function BestExactMatch(lookupValue As String) As Integer
        Dim addrTasks = ExtractAddress(lookupValue)
        If addrTasks.isValid Then
            Dim properties As New Properties
            Dim addr = addrTasks.parsedAddress
            Dim fpaResult = properties.FindPropertiesByAddress(_restUrl, _apiToken, addr)
            If fpaResult.ValueList IsNot Nothing AndAlso fpaResult.ValueList.Count = 1 Then
                Return fpaResult.ValueList.First().PropertyID
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Scores each property over the semi-address result sets: a set tagged city or state adds 1,
    ''' postalCode adds 2 and street adds 3. For example, a property appearing in two street sets
    ''' and one postalCode set scores 3+3+2 = 8, which reaches the threshold. A set with any other
    ''' tag reuses the previous set's points, or 0 if it comes first.
    ''' </summary>
    Private Function BestSemiExactMatch(lookupValue As String) As Integer
        Dim unitScores As New Dictionary(Of Integer, Integer)
        Dim currentConfidenceScore As Integer = 0
        Dim addrTasks = ExtractAddress(lookupValue)
        If addrTasks.isValid Then
            Dim properties As New Properties
            Dim addr = addrTasks.parsedAddress
            Dim fpaResults = properties.FindPropertiesBySemiAddress(_restUrl, _apiToken, addr)
            For Each fpaResult In fpaResults
                If fpaResult.ReturnDataAsString = "city" OrElse fpaResult.ReturnDataAsString = "state" Then
                    currentConfidenceScore = 1
                ElseIf fpaResult.ReturnDataAsString = "postalCode" Then
                    currentConfidenceScore = 2
                ElseIf fpaResult.ReturnDataAsString = "street" Then
                    currentConfidenceScore = 3
                End If

                If fpaResult.ValueList IsNot Nothing Then
                    For Each propertyResult In fpaResult.ValueList
                        ' TryAdd starts each new ID at 0 so the += below works, and a property
                        ' listed twice in one set gets the points twice.
                        unitScores.TryAdd(propertyResult.PropertyID, 0)
                        unitScores(propertyResult.PropertyID) += currentConfidenceScore
                    Next
                End If
            Next
            If unitScores.Count = 0 Then
                Return 0
            End If
            ' MaxBy picks a top scorer, and the checks below return 0 when that score is shared.
            ' For example, {12: 9, 15: 8} returns 12, while {12: 8, 15: 8} returns 0.
            Dim bestMatchId As Integer = unitScores.MaxBy(Function(kvp) kvp.Value).Key
            If unitScores(bestMatchId) >= 8 Then
                Dim bestMatchScore = unitScores(bestMatchId)
                If unitScores.Where(Function(kvp) kvp.Value = bestMatchScore).Count = 1 Then
                    Return bestMatchId
                End If
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' The fuzzy search only supplies candidate IDs. Each street of each candidate is then scored
    ''' with Fuzz.WeightedRatio (0 to 100) against the raw input text, not the parsed street.
    ''' </summary>
    Private Function BestFuzzyMatch(lookupValue As String) As PopDocLookupResult
        Dim lookupResult As New PopDocLookupResult
        Dim propertiesConfidenceScores As New Dictionary(Of Integer, Integer)
        Dim addrTasks = ExtractAddress(lookupValue)
        If addrTasks.isValid Then
            Dim properties As New Properties
            Dim addr = addrTasks.parsedAddress
            Dim fpaResults = properties.FindPropertiesByFuzzyAddress(_restUrl, _apiToken, addr)
            ' The HashSet drops IDs returned by more than one fuzzy result set, so each property
            ' is requested once.
            Dim propertiesHashSet As New HashSet(Of Integer)
            For Each fpaResult In fpaResults
                If fpaResult.ValueList IsNot Nothing Then
                    For Each propertyResult In fpaResult.ValueList
                        propertiesHashSet.Add(propertyResult.PropertyID)
                    Next
                End If
            Next
            Dim propertyFilterParams As New Properties.PropertyFilterParams With {
                        .IncludeAddresses = True,
                        .PropertyIDs = propertiesHashSet.ToList()
            }
            Dim propertiesResult = properties.GetProperties(_restUrl, _apiToken, propertyFilterParams)
            If propertiesResult IsNot Nothing Then
                ' Flattens to one row per property address. OrderByDescending is stable, so on
                ' equal scores the address met first wins.
                Dim bestMatchingProperty = propertiesResult.ValueList.
                                  SelectMany(Function(p) p.Addresses, Function(p, pa) New With {.PropertyID = p.PropertyID, .Address = pa.Street}).
                                  Select(Function(fpa) New With {.PropertyID = fpa.PropertyID, .Address = fpa.Address, .ConfidenceScore = Fuzz.WeightedRatio(lookupValue, fpa.Address)}).
                                  OrderByDescending(Function(x) x.ConfidenceScore).First
                lookupResult.IsSuccess = True
                lookupResult.ConfidenceScore = bestMatchingProperty.ConfidenceScore
                lookupResult.IsExternalValueStale = False
                lookupResult.ExternalEntityID = bestMatchingProperty.PropertyID
                lookupResult.ExternalValue = bestMatchingProperty.Address
                lookupResult.Value = lookupValue
            End If
        End If
        Return lookupResult
    End Function
    Public Overrides Async Function RentManagerLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        Dim lookupResult As New PopDocLookupResult
        ' The blocking searches run through Task.Run, and the semi-exact search starts only after
        ' the exact one has returned 0.
        Dim propertyUnitId = Await Task.Run(Function() BestExactMatch(lookupValue))
        If propertyUnitId = 0 Then
            propertyUnitId = Await Task.Run(Function() BestSemiExactMatch(lookupValue))
        End If

        If propertyUnitId <> 0 Then
            Dim [property] As New Properties
            ' Fetches the property by ID so that ExternalValue shows the system's stored Address
            ' rather than the input text.
            Dim propertyData = [property].GetProperty(_restUrl, _apiToken, propertyUnitId, False, True, False)
            lookupResult.IsSuccess = True
            ' Exact and semi-exact hits both get 100, so the score cannot tell them apart.
            lookupResult.ConfidenceScore = 100
            lookupResult.IsExternalValueStale = False
            lookupResult.ExternalEntityID = propertyUnitId
            lookupResult.ExternalValue = propertyData.Rows(0).Field(Of String)("Address")
            lookupResult.Value = lookupValue
        End If

        Return lookupResult
    End Function
    Public Overrides Async Function RentManagerFuzzyLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        ' The score here comes straight from WeightedRatio, unlike the fixed 100 used by
        ' RentManagerLookup.
        Dim lookupResult = Await Task.Run(Function() BestFuzzyMatch(lookupValue))
        Return lookupResult

    End Function
End Class
