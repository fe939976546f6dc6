''' <summary>
''' Holds one eviction reason's fields and searches eviction reasons through the Rent Manager API.
''' The search turns the optional ID list and active flag into a semicolon-joined filter expression,
''' then posts it with a fixed field list to /EvictionReasons/Search.
''' </summary>
Public Class EvictionReasons
    Public Property EvictionReasonID As Integer

    Public Property Name As String

    Public Property Description As String

    Public Property IsActive As Boolean

    Public Property SortOrder As Integer


    Function GetEvictionReasons(RestURL As String, APIToken As String, Parms As GetEvictionReasonsParms) As PFDataResponse(Of EvictionReasons)
        ' Nothing means no filters are applied.
        If Parms Is Nothing Then Parms = New GetEvictionReasonsParms
        Dim EvictionReasonIDsFilter = String.Empty
        If Parms.EvictionReasonIDs IsNot Nothing AndAlso Parms.EvictionReasonIDs.Count > 0 Then
            ' IDs 3 and 7 become "EvictionReasonID,in,(3,7);".
            EvictionReasonIDsFilter = String.Format("EvictionReasonID,in,({0});", String.Join(",", Parms.EvictionReasonIDs.Select(Function(x) x.ToString).ToArray))
        End If
        Dim IsActiveFilter = String.Empty
        ' True becomes "IsActive,eq,True;".
        If Not IsNothing(Parms.IsActive) Then IsActiveFilter = String.Format("IsActive,eq,{0};", Parms.IsActive.ToString)
        Dim fc = EvictionReasonIDsFilter + IsActiveFilter
        ' Drops the final semicolon; with neither filter set, the expression stays empty.
        Dim FilterExpression = fc.TrimEnd(";"c)
        Dim Fields = "EvictionReasonID,Name,Description,IsActive,SortOrder,".TrimEnd(","c)
        Dim Embeds = String.Empty
        Dim RelPath = "/EvictionReasons/Search"
        Dim GetOptions As New RentManagerAPIHelper.GetOptionsModel With {.Embeds = Embeds, .FilterExpression = FilterExpression, .Fields = Fields, .PageNumber = -1, .PageSize = -1}
        Dim Rm As New RentManagerAPIHelper
        Return Rm.PostRentManagerData(Of EvictionReasons)(RestURL, APIToken, RelPath, GetOptions)
    End Function
    Public Class GetEvictionReasonsParms
        Public Property EvictionReasonIDs As List(Of Integer)
        Public Property IsActive As Boolean?
    End Class
End Class
