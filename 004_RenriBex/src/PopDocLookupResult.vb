''' <summary>
''' Outcome of matching a document value, carrying the matched record's ID and value alongside its
''' external counterpart.
''' </summary>
Public Class PopDocLookupResult
    Inherits PFResult

    ''' <summary>
    ''' 1 if value was found using extended lookup
    ''' Other lookup tables (ie. SphereOfInfluence)
    ''' </summary>
    ''' <returns></returns>
    Public Property ExtendedLookup As Integer
    Public Property ID As Integer
    Public Property ConfidenceScore As Double
    Public Property ExternalEntityID As String
    Public Property ExternalValue As String
    Public Property Value As String

    ''' <summary>
    ''' Set on Recommendation object when aggregated values are compared to determine greatest staleness only if frequency was pick list on object
    ''' </summary>
    ''' <returns></returns>
    Public Property IsExternalValueStale As Boolean

End Class
