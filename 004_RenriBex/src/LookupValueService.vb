' Abstract lookup service that adds a parent lookup ID to the settings passed on to
' LookupValueServiceRoot. The ID is set once in the constructor and is read-only after that. Both
' the exact and the fuzzy PopDoc lookup pass the value together with ParentLookupId to their
' two-argument overloads.
Partial Public MustInherit Class LookupValueService
    Inherits LookupValueServiceRoot

    Public Sub New(connectionString As String, clientId As Integer, locationId As Integer, lookupType As LookupTypes, confidenceThreshold As Double, parentLookupId As Integer)
        MyBase.New(connectionString, clientId, locationId, lookupType, confidenceThreshold)
        Me.ParentLookupId = parentLookupId
    End Sub

    Public ReadOnly Property ParentLookupId As Integer

    Public Overrides Async Function PopDocLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        Return Await RunPopDocLookup(lookupValue, ParentLookupId)
    End Function

    Public Overrides Async Function PopDocFuzzyLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        Return Await PopDocFuzzyLookup(lookupValue, ParentLookupId)
    End Function

End Class
