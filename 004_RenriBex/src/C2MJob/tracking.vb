' Fetches a job's tracking records from the Click2Mail REST API and flattens them into a
' DataTable. The request goes through Click2MailAPIHelper, and the raw response is handed to
' PFDataResponse.ProcessC2MAPIError. Its ReturnCode and ReturnDataAsXML then decide whether the
' XML is deserialized into a job whose tracking entries become rows. The synchronous and Async
' methods build the same URL and the same five-column table; they differ only in how the HTTP call
' is awaited.
Imports System
Imports System.Web
Imports Microsoft.VisualBasic.CallType
Namespace C2MJob
Public Class tracking
    Public Const TrackingTypeIMPB As String = "IMPB"
    Public Const TrackingTypeIMB As String = "IMB"

    ''' <summary>
    ''' TrackingType defaults to the IMPB constant; JobID 42 with the defaults requests
    ''' "/jobs/42/tracking?trackingType=IMPB&amp;trackingDetail=false".
    ''' </summary>
    Public Function GetTrackingForJob(ByVal RestURL As String, ByVal AuthInfo As String, ByVal JobID As Integer, Optional ByVal TrackingType As String = TrackingTypeIMPB, Optional ByVal TrackingDetail As Boolean = False) As DataTable
        Dim pffh As New PFDataResponse
        Dim rmapir As RMAPIResponse
        Dim RequestParameters As String
        ' Boolean.ToString gives "True"/"False", so ToLower turns it into the "true"/"false" form
        ' placed in the query string.
        RequestParameters = "?trackingType=" & TrackingType & "&trackingDetail=" & TrackingDetail.ToString.ToLower
        Dim cm2mh As New Click2MailAPIHelper
        rmapir = cm2mh.GetClick2MailData(RestURL, AuthInfo, "/jobs/" & JobID.ToString & "/tracking" & RequestParameters)
        ' pffh's ReturnCode and ReturnDataAsXML are read below only after this call has processed
        ' the API response.
        pffh.ProcessC2MAPIError(rmapir)
        Dim dt As New DataTable
        ' Every column is a string, so dateTime keeps the text exactly as the API sent it rather
        ' than a parsed date.
        With dt.Columns
            .Add("barCode", Type.GetType("System.String"))
            .Add("address", Type.GetType("System.String"))
            .Add("status", Type.GetType("System.String"))
            .Add("dateTime", Type.GetType("System.String"))
            .Add("statusLocation", Type.GetType("System.String"))
        End With
        Dim tr As DataRow

        ' On a nonzero ReturnCode or an empty payload the method still returns the table, with its
        ' five columns and no rows.
        If (pffh.ReturnCode = 0 And Not String.IsNullOrEmpty(pffh.ReturnDataAsXML) = True) Then
            Dim xh As New XMLHelper
            Dim clm As New job
            Dim sh As New StringHelper
            ' The XML is deserialized as a job, and its tracking collection supplies one mailPiece
            ' per row.
            clm = xh.Deserialize(Of job)(pffh.ReturnDataAsXML)
            For Each mp As mailPiece In clm.tracking
                tr = dt.NewRow
                If IsNothing(clm.tracking) = False Then
                    tr.Item("barCode") = mp.barCode
                    tr.Item("address") = mp.address
                    tr.Item("status") = mp.status
                    tr.Item("dateTime") = mp.dateTime
                    tr.Item("statusLocation") = mp.statusLocation
                End If
                ' The row is added on every pass, so the table has one row per mailPiece in the
                ' response, in response order.
                dt.Rows.Add(tr)
            Next
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Same request, table layout and row mapping as GetTrackingForJob; only the HTTP call is
    ''' awaited.
    ''' </summary>
    Public Async Function GetTrackingForJobAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal JobID As Integer, Optional ByVal TrackingType As String = TrackingTypeIMPB, Optional ByVal TrackingDetail As Boolean = False) As Task(Of DataTable)
        Dim pffh As New PFDataResponse
        Dim rmapir As RMAPIResponse
        Dim RequestParameters As String
        RequestParameters = "?trackingType=" & TrackingType & "&trackingDetail=" & TrackingDetail.ToString.ToLower
        Dim cm2mh As New Click2MailAPIHelper
        rmapir = Await cm2mh.GetClick2MailDataAsync(RestURL, AuthInfo, "/jobs/" & JobID.ToString & "/tracking" & RequestParameters)
        pffh.ProcessC2MAPIError(rmapir)
        Dim dt As New DataTable
        With dt.Columns
            .Add("barCode", Type.GetType("System.String"))
            .Add("address", Type.GetType("System.String"))
            .Add("status", Type.GetType("System.String"))
            .Add("dateTime", Type.GetType("System.String"))
            .Add("statusLocation", Type.GetType("System.String"))
        End With
        Dim tr As DataRow

        If (pffh.ReturnCode = 0 And Not String.IsNullOrEmpty(pffh.ReturnDataAsXML) = True) Then
            Dim xh As New XMLHelper
            Dim clm As New job
            Dim sh As New StringHelper
            clm = xh.Deserialize(Of job)(pffh.ReturnDataAsXML)
            For Each mp As mailPiece In clm.tracking
                tr = dt.NewRow
                If IsNothing(clm.tracking) = False Then
                    tr.Item("barCode") = mp.barCode
                    tr.Item("address") = mp.address
                    tr.Item("status") = mp.status
                    tr.Item("dateTime") = mp.dateTime
                    tr.Item("statusLocation") = mp.statusLocation
                End If
                dt.Rows.Add(tr)
            Next
        End If
        Return dt
    End Function


End Class
End Namespace
