''' <summary>
''' Carries one prospect status as an ID and a name, and supplies two helpers. GetProspectStatuses
''' asks RentManagerAPIHelper for the prospect-status enumeration and turns the response into a
''' DataTable with ProspectStatusID and ProspectStatusName columns, passing the sort column and the
''' not-set option through unchanged. ConvertProspectStatusListToString joins the IDs with commas,
''' so IDs 4 and 9 give "4,9" and an empty list gives an empty string.
''' </summary>
Public Class ProspectStatuses
    Public Property ProspectStatusID As Integer
    Public Property Name As String

    Public Function GetProspectStatuses(RestURL As String, APIToken As String, Optional SortColumn As String = "", Optional IncludeNotSet As Boolean = True) As DataTable
        Dim _RMApiCall As New RentManagerAPIHelper
        Dim _RMAPIResp As PFDataResponse
        Dim _Statuses As DataTable

        _RMAPIResp = _RMApiCall.GetEnumerationValues(RestURL, APIToken, RentManagerAPIHelper.RentManagerEnumerations.eProspectStatus)
        _Statuses = _RMAPIResp.CreateDatatableFromResponse("ProspectStatusID", "ProspectStatusName", SortColumn, IncludeNotSet)

        Return _Statuses
    End Function

    Public Shared Function ConvertProspectStatusListToString(ProspectStatusList As List(Of ProspectStatuses)) As String
        Dim _String As String = String.Empty

        For Each _ProspectStatus As ProspectStatuses In ProspectStatusList
            _String &= _ProspectStatus.ProspectStatusID.ToString & ","
        Next

        If _String.Length > 0 Then
            _String = _String.TrimEnd(","c)
        End If

        Return _String
    End Function

End Class
