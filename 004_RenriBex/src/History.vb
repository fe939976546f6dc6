' Works with history entries through two channels: the REST API, via RentManagerAPIHelper, for
' attachments, and a MySQL database, via MySQLHelper, for date-range reads. GetPictureURLs reads
' an entry's attachment list and flattens the download URLs into one delimited string in
' ReturnDataAsString. The two AttachFileToHistory overloads post a file to the same upload path
' and differ only in which helper overload they call. API results come back as a PFDataResponse
' filled by ProcessRMAPIError, and the SQL read returns a DataTable directly.
Imports System.Net.Mime.MediaTypeNames
Imports System.Security.Cryptography.X509Certificates
Imports Alvinex.Core
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json

Public Class History

    Public Sub New()

    End Sub

#Region "Properties"

    Public Property HistoryID As Integer
    Public Property HistoryCategoryID As Integer 'int
    Public Property HistoryDate As Date
    Public Property Note As String
    Public Property FileID As Integer
    Public Property ParentID As Integer
    Public Property Attachments As List(Of Attachment)
    Public Property CreateUserID As Integer


#End Region

#Region "Gets"

    Public Function GetPictureURLs(RestURL As String, APIToken As String, HistoryID As Integer) As PFDataResponse

        Dim RMAPIHelper = New RentManagerAPIHelper
        Dim RelPath As String
        Dim RMAPIResponse As RMAPIResponse
        Dim ReturnData As New PFDataResponse
        Dim ReturnString As String = ""

        ' Reads go to "/History/…/Attachments", while uploads below use
        ' "/HistoryNotes/…/UploadAttachment".
        RelPath = "/History/" & HistoryID.ToString & "/Attachments"

        RMAPIResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, RelPath)

        ReturnData.ProcessRMAPIError(RMAPIResponse, False)

        ' The body is only deserialized when ProcessRMAPIError left a zero ReturnCode; otherwise
        ' ReturnDataAsString is never set.
        If ReturnData.ReturnCode = 0 Then
            Dim Attachments As List(Of Attachment)
            Attachments = JsonConvert.DeserializeObject(Of List(Of Attachment))(RMAPIResponse.ReturnData)

            For Each AP As Attachment In Attachments

                ' URLs are joined with "|", so attachments with URLs a and b give "a|b" once the
                ' trailing pipe is cut below; no attachments leave an empty string.
                ReturnString = ReturnString & AP.DownloadURL & "|"

            Next

            If Len(ReturnString) > 0 Then
                ReturnString = Left(ReturnString, Len(ReturnString) - 1)
            End If

            ReturnData.ReturnDataAsString = ReturnString

        End If

        Return ReturnData

    End Function

#End Region

#Region "Inserts"


    Public Function AttachFileToHistory(RestURL As String, APIToken As String, HistoryID As Integer, FileLocation As String, LocalFilePath As String) As PFDataResponse

        Dim PFD As New PFDataResponse
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim RMAPIResponse As RMAPIResponse
        Dim RelPath As String

        RelPath = "/HistoryNotes/" & HistoryID.ToString & "/UploadAttachment"

        ' This overload also passes FileLocation, with Nothing as the last argument.
        RMAPIResponse = RMAPIHelper.PostRentManagerFile(RestURL, APIToken, RelPath, FileLocation, LocalFilePath, Nothing)

        PFD.ProcessRMAPIError(RMAPIResponse, False)

        Return PFD

    End Function

    Public Function AttachFileToHistory(RestURL As String, APIToken As String, HistoryID As Integer, LocalFilePath As String) As PFDataResponse

        Dim PFD As New PFDataResponse
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim RMAPIResponse As RMAPIResponse
        Dim RelPath As String

        RelPath = "/HistoryNotes/" & HistoryID.ToString & "/UploadAttachment"

        RMAPIResponse = RMAPIHelper.PostRentManagerFile(RestURL, APIToken, RelPath, LocalFilePath)

        PFD.ProcessRMAPIError(RMAPIResponse, False)

        Return PFD

    End Function


#End Region

#Region "Gets"

    Public Function GetHistoryForDateRange(ConnectionString As String, FromDate As DateTime, Optional ToDate As DateTime = Nothing) As DataTable


        Dim lDataHelper As New MySQLHelper
        Dim HistoryDT As DataTable
        Dim SqlCmd As String


        ' Both bounds compare only the date part of HistoryDate and are inclusive, so entries at
        ' any time on FromDate or ToDate are included; dates are written as yyyy-MM-dd text.
        SqlCmd = "SELECT * from History H WHERE Date(H.HistoryDate) >= '" & FromDate.ToString("yyyy-MM-dd") & "' "

        ' An omitted ToDate holds the default Date value, which equals Nothing, so the upper bound
        ' is added only when a real ToDate is given.
        If ToDate <> Nothing Then
            SqlCmd = SqlCmd & "AND Date(H.HistoryDate) <= '" & ToDate.ToString("yyyy-MM-dd") & "' "
        End If

        HistoryDT = lDataHelper.GetDataTable(ConnectionString, SqlCmd)

        Return HistoryDT

    End Function

#End Region

End Class
