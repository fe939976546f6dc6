Public Class BillDetail
    Public Property BillDetailID As Int32
    Public Property BillID As Int32
    Public Property PropertyID As Integer
    Public Property UnitID As Integer 'Default to 0
    Public Property Is1099 As Boolean
    Public Property Amount As Decimal
    Public Property GLAccountID As Integer
    Public Property Comment As String 'Limit 50 chars
    Public Property AccountID As Integer 'Return OwnerID (the LeaseOwnerID) if called from Get operation. To save a payment from a Bill we need to have the LeaseOwnerID as the AccountID, but when we add/update a bill we need the account ID to default to the account ID used for the bill, be it a vendor or a person
    Public Property InvoiceDetailID As Integer 'ReadOnly, indicates what invoice detail is associated with this bill detail line item
    Public Property IsBillable As Boolean 'ReadOnly
    Public Property IsPrimaryOwner As Boolean 'ReadOnly
    Public Property ConcurrencyID As Integer
    Public Property MetaTag As String 'Custom property to store information



    ''' <summary>
    ''' The BillID argument, not this object's BillID property, picks the bill in the URL.
    ''' FieldsToSave is appended unchanged as the field list to save.
    ''' </summary>
    Public Function EditBillDetail(RestURL As String, APIToken As String, BillID As Int32, FieldsToSave As String) As PFDataResponse
        Dim RMData As New PFDataResponse
        Dim RMA As New RentManagerAPIHelper
        Dim RMR As RMAPIResponse
        Dim BodyString As String
        Dim FieldsToSaveString As String
        Dim JSONSerializerSettings As New Newtonsoft.Json.JsonSerializerSettings
        ' Unspecified writes any DateTime as given, with no UTC conversion or offset added.
        JSONSerializerSettings.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Unspecified
        BodyString = Newtonsoft.Json.JsonConvert.SerializeObject(Me, JSONSerializerSettings)
        FieldsToSaveString = "/Bills/" & BillID.ToString & "/BillDetails?fields=" & FieldsToSave
        RMR = RMA.PostRentManagerData(RestURL, APIToken, FieldsToSaveString, BodyString, Nothing)
        ' The response from ProcessRMAPIError is what the caller gets back.
        RMData.ProcessRMAPIError(RMR, False)
        Return RMData
    End Function

    ''' <summary>
    ''' The body is the BillDetails list as a JSON array, not this instance; every item is posted
    ''' under the BillID argument, whatever each item's own BillID holds.
    ''' </summary>
    Public Function EditBillDetails(RestURL As String, APIToken As String, BillID As Int32, BillDetails As List(Of BillDetail), FieldsToSave As String) As PFDataResponse
        Dim RMData As New PFDataResponse
        Dim RMA As New RentManagerAPIHelper
        Dim RMR As RMAPIResponse
        Dim BodyString As String
        Dim FieldsToSaveString As String
        Dim JSONSerializerSettings As New Newtonsoft.Json.JsonSerializerSettings
        JSONSerializerSettings.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Unspecified
        BodyString = Newtonsoft.Json.JsonConvert.SerializeObject(BillDetails, JSONSerializerSettings)
        FieldsToSaveString = "/Bills/" & BillID.ToString & "/BillDetails?fields=" & FieldsToSave
        RMR = RMA.PostRentManagerData(RestURL, APIToken, FieldsToSaveString, BodyString, Nothing)
        RMData.ProcessRMAPIError(RMR, False)
        Return RMData
    End Function

End Class
