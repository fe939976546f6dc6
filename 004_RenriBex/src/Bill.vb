' Models a bill and wraps the Rent Manager API calls that create, delete, disburse and attach
' files to bills, plus one direct MySQL query over bills. Each API method follows the same path.
' It builds an endpoint, serializes a payload with dates left unconverted where dates are sent,
' and posts or deletes through RentManagerAPIHelper. It then turns the RMAPIResponse into a
' PFDataResponse with ProcessRMAPIError. Methods hold no shared state apart from the instance
' itself, which only Create serializes. The nested DisburseAmountModel is the payload for
' DisburseBill.
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions

Public Class Bill
    Public Property ID As Integer
    Public Property AccountID As Integer
    Public Property Reference As String
    Public Property Comment As String
    Public Property Amount As Decimal
    Public Property TransactionDate As Date
    Public Property PostDate As Date
    Public Property DueDate As Date
    ''' <summary>
    ''' Starts as an empty list, so a new bill serializes its details as an empty array rather than
    ''' null.
    ''' </summary>
    Public Property BillDetails As New List(Of BillDetail)
    Public Property AccountType As String
    Public Property DefaultBankOption As String
    Public Property PayMethod As String
    Public Property TermID As Integer
    Public Property MetaTag As String

#Region "RM API Required"

    ''' <summary>
    ''' Posts this bill instance as a single JSON object.
    ''' </summary>
    Public Function Create(RestURL As String, APIToken As String,
                           Optional ByVal IgnoreDuplicateReferenceCheck As Boolean = False,
                           Optional ByVal ReturnBillDetails As Boolean = False, Optional logger As ILogger = Nothing) As PFDataResponse
        ' Replaces a missing logger with the no-op logger, so the helper always receives a
        ' non-null logger from this method.
        logger = If(logger, NullLogger.Instance)
        Dim classHelper As New RentManagerAPIHelper
        Dim classDataResponse As New PFDataResponse
        Dim response As RMAPIResponse
        Dim json As String
        ' With ReturnBillDetails True and the check left False, this yields
        ' "/Bills?embeds=BillDetails&SaveOptions=IgnoreDuplicateReferenceCheck,False". The "&"
        ' sits inside the If so the query stays well formed when details are not requested.
        Dim endPoint As String = "/Bills?" & If(ReturnBillDetails, "embeds=BillDetails&", String.Empty) & "SaveOptions=IgnoreDuplicateReferenceCheck," & IgnoreDuplicateReferenceCheck.ToString
        Dim jSettings As New Newtonsoft.Json.JsonSerializerSettings
        ' Keeps Newtonsoft from converting date values to another time zone when writing them.
        jSettings.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Unspecified

        json = Newtonsoft.Json.JsonConvert.SerializeObject(Me, jSettings)
        response = classHelper.PostRentManagerData(RestURL, APIToken, endPoint, json, logger)
        classDataResponse.ProcessRMAPIError(response, False)

        Return classDataResponse
    End Function

    ''' <summary>
    ''' Does not use the current instance. It serializes the whole list as one JSON array and sends
    ''' no SaveOptions, so the duplicate-reference option from Create is not applied here.
    ''' </summary>
    Public Function CreateBills(RestURL As String, APIToken As String, Bills As List(Of Bill), Optional ReturnBillDetails As Boolean = False) As PFDataResponse
        Dim classHelper As New RentManagerAPIHelper
        Dim classDataResponse As New PFDataResponse
        Dim response As RMAPIResponse
        Dim json As String
        ' Here "embeds" opens the query string itself, hence the "?" instead of "&".
        Dim endPoint As String = "/Bills" & If(ReturnBillDetails, "?embeds=BillDetails", String.Empty)

        Dim jSettings As New Newtonsoft.Json.JsonSerializerSettings
        jSettings.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Unspecified

        json = Newtonsoft.Json.JsonConvert.SerializeObject(Bills, jSettings)
        response = classHelper.PostRentManagerData(RestURL, APIToken, endPoint, json, Nothing)
        classDataResponse.ProcessRMAPIError(response, False)

        Return classDataResponse
    End Function

    Public Function DeleteBill(RestURL As String, APIToken As String, BillID As Integer) As PFDataResponse
        Dim classDataResponse As New PFDataResponse
        Dim classHelper As New RentManagerAPIHelper
        Dim response As RMAPIResponse
        Dim endPoint As String

        ' A BillID of 42 gives "/Bills/42".
        endPoint = "/Bills/" & BillID.ToString
        response = classHelper.DeleteRentManagerData(RestURL, APIToken, endPoint)

        classDataResponse.ProcessRMAPIError(response, False)

        Return classDataResponse
    End Function
#End Region

#Region "Database"
    ''' <summary>
    ''' Compares BillDate against dates rendered as yyyy-MM-dd text, with both bounds inclusive.
    ''' </summary>
    Public Function GetBillsForDateRange(ConnectionString As String, FromDate As Date, Optional ToDate As Date = Nothing) As DataTable
        Dim classSQL As New MySQLHelper
        Dim sql As String = "SELECT B.BillID, B.PayeeAccountID, A.Name, B.BillDate, B.PostDate, B.DueDate, B.Amount From bills B INNER Join accounts A ON B.PayeeAccountID = A.AccountID WHERE B.BillDate >= '" & FromDate.ToString("yyyy-MM-dd") & "' "

        ' An omitted ToDate arrives as Date.MinValue, the default of Nothing for Date, so the
        ' query then has no upper bound.
        If ToDate <> Date.MinValue Then
            sql = sql & "AND B.BillDate <= '" & ToDate.ToString("yyyy-MM-dd") & "' "
        End If

        Return classSQL.GetDataTable(ConnectionString, sql)
    End Function
#End Region

#Region "RM API Disbursal And Attachments"
    ''' <summary>
    ''' Posts the disbursal model rather than the bill, to a fixed endpoint. Date handling matches
    ''' Create.
    ''' </summary>
    Public Function DisburseBill(RestURL As String, APIToken As String, DisburseAmount As Bill.DisburseAmountModel) As PFDataResponse
        Dim classDataResponse As New PFDataResponse
        Dim classHelper As New RentManagerAPIHelper
        Dim response As RMAPIResponse
        Dim json As String
        Dim endPoint As String
        Dim jSettings As New Newtonsoft.Json.JsonSerializerSettings
        jSettings.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Unspecified

        json = Newtonsoft.Json.JsonConvert.SerializeObject(DisburseAmount, jSettings)
        endPoint = "/Bills/DisburseAmount"
        response = classHelper.PostRentManagerData(RestURL, APIToken, endPoint, json, Nothing)
        classDataResponse.ProcessRMAPIError(response, False)

        Return classDataResponse
    End Function

    ''' <summary>
    ''' Looks up the "eDisbursalMethod" list through PFDataSystem. GetBillPayMethods differs only in
    ''' the name it passes.
    ''' </summary>
    Public Function GetDisbursalMethods(RestURL As String, APIToken As String) As DataTable
        Dim classSystem As New PFDataSystem
        Return classSystem.GetRentManagerAPIInformation(RestURL, APIToken, "eDisbursalMethod")
    End Function

    Public Function GetBillPayMethods(RestURL As String, APIToken As String) As DataTable
        Dim classSystem As New PFDataSystem
        Return classSystem.GetRentManagerAPIInformation(RestURL, APIToken, "eBillPayMethod")
    End Function

    ''' <summary>
    ''' The file is read from the local path by the helper and uploaded to
    ''' "/Bills/{BillID}/UploadAttachment"; BillID 7 gives "/Bills/7/UploadAttachment".
    ''' </summary>
    Public Function AttachFileToBill(RestURL As String, APIToken As String, BillID As Integer, LocalExistingFilePath As String, Optional logger As ILogger = Nothing) As PFDataResponse
        logger = If(logger, NullLogger.Instance)
        Dim classDataResponse As New PFDataResponse
        Dim classHelper As New RentManagerAPIHelper
        Dim response As RMAPIResponse
        Dim endPoint As String = "/Bills/" & BillID.ToString & "/UploadAttachment"

        response = classHelper.PostRentManagerFile(RestURL, APIToken, endPoint, LocalExistingFilePath, logger)
        classDataResponse.ProcessRMAPIError(response, False)

        Return classDataResponse
    End Function
#End Region

#Region "Child Classes"
    ''' <summary>
    ''' Request body for DisburseBill. SelectedIDs starts empty, so it is never Nothing unless a
    ''' caller assigns it.
    ''' </summary>
    Public Class DisburseAmountModel
        Public Property DisbursalTypeID As Integer
        Public Property DisbursalMethodID As Integer
        Public Property SelectedIDs As New List(Of Integer)
        Public Property Amount As Decimal
        Public Property GLAccountID As Integer
        Public Property UserDefinedFieldID As Integer
        Public Property Memo As String
        Public Property SelectedPropertyID As Integer
        Public Property SelectedUnitID As Integer
        Public Property Is1099 As Boolean
        Public Property MetaTag As String
    End Class

#End Region

End Class
