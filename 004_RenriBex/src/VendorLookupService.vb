' Resolves a vendor name to an external vendor record in two ways. The exact lookup asks for a
' vendor by name, and the fuzzy lookup loads every vendor and scores each name with FuzzySharp.
' Both wrap synchronous REST calls in Task.Run and fill the same result shape. The base class
' receives the confidence threshold, and neither method here compares scores against it.
Imports Newtonsoft.Json.Linq
Imports System.Text.Json
Imports FuzzySharp

Public Class VendorLookupService
    Inherits LookupValueServiceRoot

    Private ReadOnly _restUrl As String
    Private ReadOnly _apiToken As String

    Sub New(connectionString As String, restUrl As String, apiToken As String, clientId As Integer, locationId As Integer, confidenceThreshold As Double)
        MyBase.New(connectionString, clientId, locationId, LookupTypes.Vendor, confidenceThreshold)
        _restUrl = restUrl
        _apiToken = apiToken
    End Sub

    Public Overrides Async Function RentManagerLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        Dim result As New PopDocLookupResult

        ' Task.Run moves the blocking REST call off the caller's thread so the override can be
        ' awaited.
        Dim vendor = Await Task.Run(Function()
                                        Dim v As New Vendor()
                                        Return v.FindVendorByName(_restUrl, _apiToken, lookupValue)
                                    End Function)
        ' When no vendor is found, the new result is returned untouched, with IsSuccess left
        ' False.
        If vendor IsNot Nothing Then
            result.IsSuccess = True
            ' A name match counts as certain, so the score is fixed at 100 instead of being
            ' computed.
            result.ConfidenceScore = 100
            result.IsExternalValueStale = False
            result.ExternalEntityID = vendor.VendorID
            result.ExternalValue = vendor.Name
            result.Value = lookupValue
        End If

        Return result
    End Function

    Public Overrides Async Function RentManagerFuzzyLookup(lookupValue As String) As Task(Of PopDocLookupResult)
        Dim result As New PopDocLookupResult

        Dim vendors As DataTable = Await Task.Run(Function()
                                                      Dim v As New Vendor()
                                                      Return v.GetVendors(_restUrl, _apiToken, True)
                                                  End Function)

        If vendors IsNot Nothing Then
            ' Ties keep table order because LINQ ordering is stable, so scores 72, 95, 95 select
            ' the first 95 row.
            Dim matches = (From v In vendors
                           Select VendorID = v.Field(Of Integer)("VendorID"), Name = v.Field(Of String)("VendorName"), ConfidenceScore = Fuzz.WeightedRatio(lookupValue, v.Field(Of String)("VendorName"))
                           Order By ConfidenceScore Descending).First

            result.IsSuccess = True
            ' The top score is copied as is, even if it is low.
            result.ConfidenceScore = matches.ConfidenceScore
            result.IsExternalValueStale = False
            result.ExternalEntityID = matches.VendorID
            result.ExternalValue = matches.Name
            result.Value = lookupValue
        End If

        Return result
    End Function
End Class
