' Fetches charge types from a Rent Manager REST endpoint and reshapes the JSON into DataTables
' with ChargeTypeID, Name and DefaultAmount columns. GetChargeType asks for one record by ID, and
' GetChargeTypes asks for a list, optionally of active records only. Both send the request through
' RentManagerAPIHelper, let PFDataResponse check the reply, and parse the body only when that
' check reports success. GetChargeTypeDefaultValue builds on GetChargeType.
Imports Newtonsoft.Json.Linq
Imports System.Dynamic

Public Class ChargeType

#Region "Get ChargeType Methods"

    Public Function GetChargeType(ByVal RestURL As String,
                  ByVal APIToken As String,
                  ByVal ChargeTypeID As Integer) As DataTable
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim PFDR As New PFDataResponse
        Dim RequestURL As String
        Dim RMAPIResponse As RMAPIResponse
        Dim dt As New DataTable

        ' The ID goes into the path, and the field list limits the reply to the three columns; ID
        ' 7 gives "/ChargeTypes/7?fields=ChargeTypeID,DefaultAmount,Name".
        RequestURL = "/ChargeTypes/" & ChargeTypeID.ToString & "?fields=ChargeTypeID,DefaultAmount,Name"
        RMAPIResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, RequestURL)
        PFDR.ProcessRMAPIError(RMAPIResponse, False)
        'Set Columns on Datatable
        dt.Columns.Add("ChargeTypeID", Type.GetType("System.Int32"))
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("DefaultAmount", Type.GetType("System.Decimal"))
        ' The columns are added before this check, so a failed or empty reply still returns a
        ' table with the expected schema and no rows.
        If PFDR.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then
            ' A single-record request comes back as one JSON object, so it is parsed as a JObject
            ' rather than an array.
            Dim JOBJ As JObject = JObject.Parse(RMAPIResponse.ReturnData)
            Dim dr As DataRow
            dr = dt.NewRow
            dr("ChargeTypeID") = JOBJ("ChargeTypeID")
            dr("Name") = JOBJ("Name")
            dr("DefaultAmount") = JOBJ("DefaultAmount")
            dt.Rows.Add(dr)
        End If
        Return dt
    End Function

    Public Function GetChargeTypes(ByVal RestURL As String,
                  ByVal APIToken As String,
                  Optional ByVal ActiveOnly As Boolean = True) As DataTable
        Dim RMAPIHelper As New RentManagerAPIHelper
        Dim PFDR As New PFDataResponse
        Dim RequestURL As String
        Dim RMAPIResponse As RMAPIResponse
        Dim dt As New DataTable

        ' With ActiveOnly True the filter "IsActive,eq,true" is appended, which leaves out
        ' inactive charge types; passing False returns all of them.
        RequestURL = "/ChargeTypes?fields=ChargeTypeID,DefaultAmount,Name" & If(ActiveOnly, "&filters=IsActive,eq,true", String.Empty)
        RMAPIResponse = RMAPIHelper.GetRentManagerData(RestURL, APIToken, RequestURL)
        PFDR.ProcessRMAPIError(RMAPIResponse, False)
        'Set Columns on Datatable
        dt.Columns.Add("ChargeTypeID", Type.GetType("System.Int32"))
        dt.Columns.Add("Name", Type.GetType("System.String"))
        dt.Columns.Add("DefaultAmount", Type.GetType("System.Decimal"))
        If PFDR.ReturnCode = 0 And Not String.IsNullOrEmpty(RMAPIResponse.ReturnData) Then
            Dim JARY As JArray = JArray.Parse(RMAPIResponse.ReturnData)
            Dim JOBJ As JObject
            Dim dr As DataRow
            ' Each array element is treated as an object and becomes one row, in the order the API
            ' returned them.
            For Each row In JARY
                JOBJ = row
                dr = dt.NewRow
                dr("ChargeTypeID") = JOBJ("ChargeTypeID")
                dr("Name") = JOBJ("Name")
                dr("DefaultAmount") = JOBJ("DefaultAmount")
                dt.Rows.Add(dr)
            Next
        End If
        Return dt
    End Function

#End Region


    Public Function GetChargeTypeDefaultValue(ByVal RestURL As String,
          ByVal APIToken As String,
          ByVal ChargeTypeID As Integer) As Decimal
        Dim chargetypes As DataTable = GetChargeType(RestURL, APIToken, ChargeTypeID)
        ' Reads DefaultAmount from the first row of the single-ID lookup.
        Return chargetypes(0)("DefaultAmount")
    End Function

End Class
