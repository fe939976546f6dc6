' Reads payment terms from the remote REST API into DataTables and turns a term into a due date.
' GetBillTerms and GetBillTerm each send a GET request, pass the response through PFDataResponse
' error handling, and copy the JSON fields into the same six-column table. GetDueDateForTerm calls
' GetBillTerm and applies the first positive rule among MonthDay, NetDays and NetMonths. On an
' error or an empty response, the tables come back with their columns but no rows.
Imports Newtonsoft.Json.Linq

Public Class BillTerms
    Public Function GetBillTerms(RestURL As String, APIToken As String, Optional ActiveOnly As Boolean = True) As DataTable
        Dim RMA As New RentManagerAPIHelper
        Dim PFDR As New PFDataResponse
        Dim DT As New DataTable
        Dim RequestURL As String
        Dim RMR As RMAPIResponse

        ' When ActiveOnly is False no filter is appended, so inactive terms are returned as well.
        RequestURL = "/Terms?fields=IsActive,MonthDay,Name,NetDays,NetMonths,TermID" & If(ActiveOnly = True, "&filters=IsActive,eq,True", String.Empty)
        RMR = RMA.GetRentManagerData(RestURL, APIToken, RequestURL)
        PFDR.ProcessRMAPIError(RMR, False)
        DT.Columns.Add("TermID", Type.GetType("System.Int32"))
        DT.Columns.Add("Name", Type.GetType("System.String"))
        DT.Columns.Add("MonthDay", Type.GetType("System.Int32"))
        DT.Columns.Add("NetDays", Type.GetType("System.Int32"))
        DT.Columns.Add("NetMonths", Type.GetType("System.Int32"))
        DT.Columns.Add("IsActive", Type.GetType("System.Boolean"))
        ' Rows are added only when the error check leaves ReturnCode at 0 and the body is
        ' non-empty; otherwise the caller gets the schema with no rows.
        If PFDR.ReturnCode = 0 And Not String.IsNullOrEmpty(RMR.ReturnData) Then 'Valid, process
            Dim JArr As JArray
            Dim NewRow As DataRow
            ' The list endpoint returns a JSON array, and each element becomes one row.
            JArr = JArray.Parse(RMR.ReturnData)
            For Each BT As JObject In JArr
                NewRow = DT.NewRow
                NewRow("TermID") = BT("TermID")
                NewRow("Name") = BT("Name")
                NewRow("MonthDay") = BT("MonthDay")
                ' DataTable column lookup is case-insensitive here, so "Netdays" resolves to the
                ' NetDays column.
                NewRow("Netdays") = BT("NetDays")
                NewRow("NetMonths") = BT("NetMonths")
                newrow("IsActive") = BT("IsActive")
                DT.Rows.Add(NewRow)
            Next
        End If
        Return DT
    End Function

    Public Function GetBillTerm(RestURL As String, APIToken As String, TermID As Int32) As DataTable
        Dim RMA As New RentManagerAPIHelper
        Dim PFDR As New PFDataResponse
        Dim DT As New DataTable
        Dim RequestURL As String
        Dim RMR As RMAPIResponse

        RequestURL = "/Terms/" & TermID.ToString & "?fields=IsActive,MonthDay,Name,NetDays,NetMonths,TermID"
        RMR = RMA.GetRentManagerData(RestURL, APIToken, RequestURL)
        PFDR.ProcessRMAPIError(RMR, False)
        DT.Columns.Add("TermID", Type.GetType("System.Int32"))
        DT.Columns.Add("Name", Type.GetType("System.String"))
        DT.Columns.Add("MonthDay", Type.GetType("System.Int32"))
        DT.Columns.Add("NetDays", Type.GetType("System.Int32"))
        DT.Columns.Add("NetMonths", Type.GetType("System.Int32"))
        DT.Columns.Add("IsActive", Type.GetType("System.Boolean"))
        If PFDR.ReturnCode = 0 And Not String.IsNullOrEmpty(RMR.ReturnData) Then 'Valid, process
            Dim JObj As JObject
            Dim NewRow As DataRow
            ' The single-term endpoint returns one object, so at most one row is added.
            JObj = JObject.Parse(RMR.ReturnData)
            NewRow = DT.NewRow
            NewRow("TermID") = JObj("TermID")
            NewRow("Name") = JObj("Name")
            NewRow("MonthDay") = JObj("MonthDay")
            NewRow("Netdays") = JObj("NetDays")
            NewRow("NetMonths") = JObj("NetMonths")
            newrow("IsActive") = JObj("IsActive")
            DT.Rows.Add(NewRow)
        End If
        Return DT
    End Function

    Public Function GetDueDateForTerm(RestURL As String, APIToken As String, InitialDate As Date, TermID As Int32) As Date
        Dim DR As DataTable
        Dim ReturnDate As Date

        DR = GetBillTerm(RestURL, APIToken, TermID)
        ' An unknown term or a failed call yields no row, and InitialDate is returned unchanged.
        If DR.Rows.Count > 0 Then
            ' MonthDay takes priority and always targets the following month; a December initial
            ' date with MonthDay 10 gives 10 January of the next year.
            If DR(0)("MonthDay") > 0 Then 'Month Day
                Dim MD As Date
                Dim Y As Integer
                Dim M As Integer
                Dim D As Integer
                If InitialDate.Month = 12 Then
                    Y = InitialDate.Year + 1
                    M = 1
                Else
                    Y = InitialDate.Year
                    M = InitialDate.Month + 1
                End If
                D = CInt(DR(0)("MonthDay"))
                ' New Date throws if MonthDay exceeds the length of the target month, for example
                ' 31 when the next month is February.
                MD = New Date(Y, M, D)
                ReturnDate = MD
            ElseIf DR(0)("NetDays") > 0 Then 'Net days
                ' NetDays counts calendar days, so 30 moves the 5th of one month 30 days forward.
                ReturnDate = InitialDate.AddDays(DR(0)("NetDays"))
            Else 'Net Months
                ' Reached when MonthDay and NetDays are both 0 or less; NetMonths 0 returns
                ' InitialDate itself, and AddMonths(1) from 31 January clamps to the last day of
                ' February.
                ReturnDate = InitialDate.AddMonths(CInt(DR(0)("NetMonths")))
            End If
        Else
            ReturnDate = InitialDate
        End If
        Return ReturnDate
    End Function

End Class
