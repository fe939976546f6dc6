''' <summary>
''' Owner status with ID and name, plus helpers that fetch the owner status enumeration from Rent
''' Manager as a DataTable and join status IDs into comma-separated text.
''' </summary>
Public Class OwnerStatuses

    Public Sub New()

    End Sub

    Public Property OwnerStatusID As Integer
    Public Property Name As String

    Public Function GetOwnerStatuses(ByVal RestURL As String, ByVal APIToken As String, Optional SortColumn As String = "",
                                     Optional IncludeNotSet As Boolean = True) As DataTable
        Dim rmHelper As RentManagerAPIHelper = New RentManagerAPIHelper()

        ' Columns are named OwnerStatusID and OwnerStatusName; the sort column and the
        ' include-not-set flag pass straight through.
        Return rmHelper.GetEnumerationValues(RestURL, APIToken, RentManagerAPIHelper.RentManagerEnumerations.eOwnerStatus).CreateDatatableFromResponse("OwnerStatusID",
                                             "OwnerStatusName", SortColumn, IncludeNotSet)
    End Function

    Public Shared Function ConvertOwnerStatusListToString(ByVal OwnerStatusList As List(Of OwnerStatuses)) As String
        Dim OwnerStatuses As String = String.Empty

        For Each OwnerStatus As OwnerStatuses In OwnerStatusList
            OwnerStatuses = OwnerStatuses & OwnerStatus.OwnerStatusID.ToString & ","
        Next

        ' IDs 1 and 3 build "1,3," and then trim to "1,3"; an empty list returns an empty string.
        If OwnerStatuses.Length > 0 Then OwnerStatuses = OwnerStatuses.TrimEnd(","c)
        Return OwnerStatuses
    End Function
End Class
