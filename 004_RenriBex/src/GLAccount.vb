' Wraps the REST API's GL account endpoints through RentManagerAPIHelper: one method reads
' accounts into a DataTable shaped for display, the other deletes an account by its ID. Reads go
' through the helper's typed call, which hands back a list of the private
' GLAccountForGetGLAccounts rows. The delete takes the raw response and turns it into a
' PFDataResponse with ProcessRMAPIError. Each call builds its own helper, so the methods share no
' state between calls.
Imports System.Net.Mime.MediaTypeNames
Imports System.Security.Cryptography.X509Certificates
Imports Alvinex.Core
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json

Public Class GLAccount

    Public Sub New()

    End Sub

#Region "Properties"


    Private Property GLAccountID As Integer 'int
    Private Property ParentGLAccountID As Integer 'int
    Private Property ParentGLAccount As GLAccount
    Private Property Name As String
    Private Property Description As String
    Private Property Reference As String
    Private Property IsActive As Boolean 'bool


#End Region

#Region "Gets"

    Public Function GetGLAccounts(RestURL As String, APIToken As String, Optional ActiveOnly As Boolean = True) As DataTable

        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim DT As New DataTable
        Dim RelPath As String
        Dim PFD As PFDataResponse(Of GLAccountForGetGLAccounts)

        ' The query asks only for the four fields that GLAccountForGetGLAccounts holds, sorted by
        ' SortOrder; with ActiveOnly False no filters part is added, so inactive accounts come
        ' back too.
        RelPath = "/GLAccounts?orderingOptions=SortOrder&fields=GLAccountID,Name,ParentGLAccountID,Reference" &
                    If(ActiveOnly, "&filters=IsActive,eq,True", String.Empty)


        PFD = RMAPIHelper.GetRentManagerData(Of GLAccountForGetGLAccounts)(RestURL, APIToken, RelPath)

        DT.Columns.Add("GLAccountID", Type.GetType("System.Int32"))
        DT.Columns.Add("ParentGLAccountID", Type.GetType("System.Int32"))
        DT.Columns.Add("Name", Type.GetType("System.String"))
        DT.Columns.Add("Reference", Type.GetType("System.String"))
        DT.Columns.Add("FullName", Type.GetType("System.String"))


        ' With no list returned, the caller gets an empty table that still has all five columns,
        ' because the columns are added before this check.
        If PFD.ValueList IsNot Nothing Then

            Dim DR As DataRow
            For Each val As GLAccountForGetGLAccounts In PFD.ValueList
                DR = DT.NewRow
                DR("GLAccountID") = val.GLAccountID
                DR("ParentGLAccountID") = val.ParentGLAccountID
                DR("Name") = val.Name
                DR("Reference") = val.Reference
                ' FullName joins Reference and Name, so Reference "4000" and Name "Rent" give
                ' "4000 - Rent".
                DR("FullName") = val.Reference & " - " & val.Name

                DT.Rows.Add(DR)
            Next

        End If


        Return DT

    End Function


#End Region

#Region "Deletes"


    Public Function DeleteGLAccount(RestURL As String, APIToken As String, GLAccountID As Integer) As PFDataResponse

        Dim PFD As New PFDataResponse
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim RMAPIResponse As RMAPIResponse
        Dim RelPath As String

        ' The account ID is part of the resource path, so ID 57 deletes "/GLAccounts/57".
        RelPath = "/GLAccounts/" & GLAccountID.ToString

        RMAPIResponse = RMAPIHelper.DeleteRentManagerData(RestURL, APIToken, RelPath)

        PFD.ProcessRMAPIError(RMAPIResponse, False)

        Return PFD

    End Function

#End Region

#Region "Subclasses"

    ''' <summary>
    ''' Its property names match the fields requested in GetGLAccounts's query string.
    ''' </summary>
    Private Class GLAccountForGetGLAccounts
        Public Property GLAccountID As Integer
        Public Property ParentGLAccountID As Integer
        Public Property Name As String
        Public Property Reference As String
    End Class

#End Region

End Class
