' Wraps calls to a text-messaging REST API: sending a text, reading broadcast templates, listing
' outgoing texts and listing broadcast batches for a date range. Every public method follows the
' same path: it creates a RentManagerAPIHelper, builds a relative URL with its filters and field
' list, and sends the request. It then passes the RMAPIResponse to
' PFDataResponse.ProcessRMAPIError and reads ReturnData with Newtonsoft JObject or JArray only
' when ReturnCode is 0 and data came back. The nested model classes and the enum describe the
' shapes that these calls exchange.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class TextMessage

    ''' <summary>
    ''' These four properties form the JSON body of SendText, because that method serializes the
    ''' whole instance.
    ''' </summary>
    Public Property ParentID As Integer
    Public Property ParentType As Integer
    Public Property PhoneNumber As String
    Public Property Message As String


    ''' <summary>
    ''' The arguments overwrite this instance's properties before they are serialized, so a shared
    ''' TextMessage keeps the values from the most recent send.
    ''' </summary>
    Public Function SendText(ByVal RestURL As String, ByVal APIToken As String, ByVal ParentID As Integer,
                             ByVal ParentType As Integer, ByVal PhoneNumber As String, ByVal Message As String) As PFDataResponse

        Dim RMAPIH As New RentManagerAPIHelper

        Dim SetDataRsp = New PFDataResponse()

        Me.ParentID = ParentID
        Me.ParentType = ParentType
        Me.PhoneNumber = PhoneNumber
        Me.Message = Message

        Dim RelativeURL As String
        ' SerializeObject(Me) writes every public instance property (ParentID, ParentType,
        ' PhoneNumber, Message) as the request body. Nested classes are types, not properties, so
        ' they do not appear in it.
        Dim TextMessageJSON As String = JsonConvert.SerializeObject(Me)

        RelativeURL = "/TextMessagingConversations/SendText"

        ' Nothing is passed as the last argument; the text goes out as a POST of the JSON body to
        ' the SendText endpoint.
        Dim TextMessageRsp As RMAPIResponse = RMAPIH.PostRentManagerData(RestURL, APIToken, RelativeURL, TextMessageJSON, Nothing)

        ' The API outcome is copied into SetDataRsp, which is the only result a caller gets; no
        ' data from the reply is read.
        SetDataRsp.ProcessRMAPIError(TextMessageRsp, False)

        Return SetDataRsp

    End Function

    ''' <summary>
    ''' Returns only the message body of one broadcast template, or an empty string when the call
    ''' fails or returns no data, so callers cannot tell an error from an empty template by the
    ''' return value alone.
    ''' </summary>
    Public Function GetTextMessageTemplate(ByVal RestURL As String, ByVal APIToken As String, ByVal TextMessageTemplateID As Integer) As String

        Dim RMAPIH As New RentManagerAPIHelper

        Dim DataRsp = New PFDataResponse()

        Dim RelativeURL As String

        Dim TxtMsg As String

        ' The fields filter limits the reply to MessageText, so the parsed object is expected to
        ' hold just that key.
        RelativeURL = "/NDTTextBroadcasts/" + TextMessageTemplateID.ToString() + "?fields=MessageText"
        Dim TextMessageTemplate As RMAPIResponse = RMAPIH.GetRentManagerData(RestURL, APIToken, RelativeURL)

        DataRsp.ProcessRMAPIError(TextMessageTemplate, False)

        If DataRsp.ReturnCode = 0 And Not String.IsNullOrEmpty(TextMessageTemplate.ReturnData) Then

            ' The reply for a single ID is parsed as one JSON object, not an array.
            Dim TxtMsgTmp As String = JObject.Parse(TextMessageTemplate.ReturnData).Item("MessageText").ToString

            TxtMsg = TxtMsgTmp

        Else
            TxtMsg = String.Empty
        End If

        Return TxtMsg

    End Function

    ''' <summary>
    ''' Produces a DataTable with a fixed five-column schema, so callers get the same columns even
    ''' when the request fails and the table has no rows.
    ''' </summary>
    Public Function GetTextMessageTemplates(ByVal RestURL As String, ByVal APIToken As String) As DataTable

        Dim RMAPIH As New RentManagerAPIHelper

        Dim DataRsp = New PFDataResponse()

        Dim RelativeURL As String

        ' The field list here matches the columns added below, so each requested field lands in a
        ' column of the same name.
        RelativeURL = "/NDTTextBroadcasts?fields=Description,MessageText,Name,NDTTextBroadcastID,ScriptingType"
        Dim TextMessageTemplates As RMAPIResponse = RMAPIH.GetRentManagerData(RestURL, APIToken, RelativeURL)

        DataRsp.ProcessRMAPIError(TextMessageTemplates, False)

        Dim TextMessageTemplatesDT As New DataTable
        TextMessageTemplatesDT.Columns.Add("NDTTextBroadcastID", System.Type.GetType("System.Int32"))
        TextMessageTemplatesDT.Columns.Add("Name", System.Type.GetType("System.String"))
        TextMessageTemplatesDT.Columns.Add("Description", System.Type.GetType("System.String"))
        TextMessageTemplatesDT.Columns.Add("MessageText", System.Type.GetType("System.String"))
        TextMessageTemplatesDT.Columns.Add("ScriptingType", System.Type.GetType("System.String"))

        ' Rows are added only on success with non-empty data; otherwise the empty, already-shaped
        ' table is returned.
        If DataRsp.ReturnCode = 0 And Not String.IsNullOrEmpty(TextMessageTemplates.ReturnData) Then

            Dim resultsAry As JArray = JArray.Parse(TextMessageTemplates.ReturnData)

            For Each item As JObject In resultsAry

                Dim NewRow As DataRow = TextMessageTemplatesDT.NewRow
                ' Each JSON value is assigned straight to the typed column, so the DataTable
                ' converts it to Int32 or String as it stores it.
                NewRow.Item("NDTTextBroadcastID") = item.Item("NDTTextBroadcastID")
                NewRow.Item("Name") = item.Item("Name")
                NewRow.Item("Description") = item.Item("Description")
                NewRow.Item("MessageText") = item.Item("MessageText")
                NewRow.Item("ScriptingType") = item.Item("ScriptingType")
                TextMessageTemplatesDT.Rows.Add(NewRow)

            Next

        End If

        Return TextMessageTemplatesDT

    End Function


    ''' <summary>
    ''' Lists outgoing texts sent to tenants between two dates, filling one row per text into a
    ''' fixed schema.
    ''' </summary>
    Public Function GetTextMessages(ByVal RestURL As String, ByVal APIToken As String,
                                    ByVal FromDate As DateTime, ByVal ToDate As DateTime,
                                    ByVal Direction As TextMessageDirection, Optional ByVal ParentType As String = "", Optional ByVal ParentID As Integer = -1) As DataTable

        Dim RMAPIH As New RentManagerAPIHelper

        Dim RelativeURL As String

        Dim TextMessages As RMAPIResponse

        Dim DataRsp = New PFDataResponse()

        ' The column set is built before the request, so the same schema comes back whether or not
        ' the call succeeds.
        Dim TextMessagesDT As New DataTable
        TextMessagesDT.Columns.Add("LocationID", System.Type.GetType("System.Int32"))
        TextMessagesDT.Columns.Add("Message", System.Type.GetType("System.String"))
        TextMessagesDT.Columns.Add("NDTBroadcastBatchID", System.Type.GetType("System.Int32"))
        TextMessagesDT.Columns.Add("OutgoingTextID", System.Type.GetType("System.Int32"))
        TextMessagesDT.Columns.Add("ParentID", System.Type.GetType("System.Int32"))
        TextMessagesDT.Columns.Add("ParentType", System.Type.GetType("System.String"))
        TextMessagesDT.Columns.Add("PhoneNumber", System.Type.GetType("System.String"))
        TextMessagesDT.Columns.Add("SentDate", System.Type.GetType("System.DateTime"))
        TextMessagesDT.Columns.Add("SentUser.Username", System.Type.GetType("System.String"))
        TextMessagesDT.Columns.Add("SentUser.FirstName", System.Type.GetType("System.String"))
        TextMessagesDT.Columns.Add("SentUser.LastName", System.Type.GetType("System.String"))
        TextMessagesDT.Columns.Add("SentUserID", System.Type.GetType("System.Int32"))
        TextMessagesDT.Columns.Add("Tenant.FirstName", System.Type.GetType("System.String"))
        TextMessagesDT.Columns.Add("Tenant.LastName", System.Type.GetType("System.String"))

        ' The filter keeps only texts whose ParentType is Tenant and whose SentDate lies between
        ' the two dates, each formatted year-month-day, so any time of day on FromDate or ToDate
        ' is dropped. Tenant is embedded so that its FirstName and LastName come back with each
        ' text.
        RelativeURL = "/OutgoingTexts?embeds=Tenant&filters=ParentType,eq,Tenant;SentDate,bt,(" + FromDate.ToString("yyyy-MM-dd") + "," + ToDate.ToString("yyyy-MM-dd") + ")&fields=LocationID,Message,NDTBroadcastBatchID,OutgoingTextID,ParentID,ParentType,PhoneNumber,SentDate,SentUserID,Tenant(FirstName,LastName)"

        TextMessages = RMAPIH.GetRentManagerData(RestURL, APIToken, RelativeURL)

        DataRsp.ProcessRMAPIError(TextMessages, False)

        If DataRsp.ReturnCode = 0 And Not String.IsNullOrEmpty(TextMessages.ReturnData) Then

            ' Get the tenants these texts were sent to, then load their leases and properties
            Dim DistinctTenantIDs As List(Of Tenants) = GetDistinctTenantIDsFromOutgoingTexts(TextMessages.ReturnData)

            ' Leases and properties are fetched once for the whole set of distinct tenants, not
            ' once per text, and this happens before any rows are built.
            Dim LeaseData As New Leases
            LeaseData.GetLeasesForTenants(RestURL, APIToken, DistinctTenantIDs, True)

            Dim PropertyData As New Properties
            PropertyData.GetPropertiesForTenants(RestURL, APIToken, DistinctTenantIDs)

            Dim resultsAry As JArray = JArray.Parse(TextMessages.ReturnData)

            ' Each element of the array becomes one row; only the top-level fields are copied
            ' here.
            For Each item As JObject In resultsAry

                Dim NewRow As DataRow = TextMessagesDT.NewRow
                NewRow.Item("LocationID") = item.Item("LocationID")
                NewRow.Item("Message") = item.Item("Message")
                NewRow.Item("NDTBroadcastBatchID") = item.Item("NDTBroadcastBatchID")
                NewRow.Item("OutgoingTextID") = item.Item("OutgoingTextID")
                NewRow.Item("ParentID") = item.Item("ParentID")
                NewRow.Item("ParentType") = item.Item("ParentType")
                NewRow.Item("PhoneNumber") = item.Item("PhoneNumber")
                NewRow.Item("SentDate") = item.Item("SentDate")
                NewRow.Item("SentUserID") = item.Item("SentUserID")
                TextMessagesDT.Rows.Add(NewRow)

            Next

        End If

        Return TextMessagesDT

    End Function

    ''' <summary>
    ''' Turns the outgoing-text JSON array into one Tenants object per distinct ParentID, with only
    ''' TenantID set. For example, texts with ParentID 5, 7 and 5 give two Tenants, 5 then 7,
    ''' because Distinct keeps first-occurrence order.
    ''' </summary>
    Private Function GetDistinctTenantIDsFromOutgoingTexts(ByVal Json As String) As List(Of Tenants)

        Dim Tenants As New List(Of Tenants)

        Dim JsonAry As JArray = JArray.Parse(Json)

        ' A text with no ParentID token yields Nothing from SelectToken, and
        ' Convert.ToInt32(Nothing) gives 0, so such texts collapse into a single tenant ID of 0.
        Dim DistinctParentIDs As List(Of Integer) = (From tn In JsonAry Select Convert.ToInt32(tn.SelectToken("ParentID"))).Distinct.ToList

        Tenants = (From t In DistinctParentIDs Select New Tenants With {.TenantID = t}).ToList

        Return Tenants

    End Function

    ''' <summary>
    ''' Fetches broadcast batches whose ScheduledDate falls in the range, with their detail rows and
    ''' creating user embedded. The method always returns the PFDataResponse that holds the API
    ''' outcome.
    ''' </summary>
    Public Function GetTextBroadcastBatchesForDateRange(ByVal RestURL As String, ByVal APIToken As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, Optional ByVal PublishedOnly As Boolean = True, Optional ByVal ReturnDatatable As Boolean = False) As PFDataResponse

        Dim RMAPIH As New RentManagerAPIHelper

        Dim RelativeURL As String

        Dim BroadcastMessageBatches As RMAPIResponse

        Dim DataRsp = New PFDataResponse()

        ' With PublishedOnly set to True (the default), a second filter joined by a semicolon
        ' drops cancelled batches; with False, cancelled batches are included.
        RelativeURL = "/NDTTextBroadcastBatches?embeds=NDTBroadcastBatchDetails,CreateUser&filters=ScheduledDate,bt,(" + FromDate.ToString("yyyy-MM-dd") + "," + ToDate.ToString("yyyy-MM-dd") + ")" +
          If(PublishedOnly, ";IsCancelled,eq,false", String.Empty) +
          "&fields=BroadcastType,IsCancelled,CreateUserID,MessageDescription,MessageName,NDTTextBroadcastBatchID,ScheduledDate," +
          ",ScriptingType,NDTBroadcastBatchDetails(NDTBroadcastBatchDetailID,NDTBroadcastBatchID,Name,PhoneNumber,ParentType,ParentID,MessageText),CreateUser(UserID,Username,Lastname,Firstname)"

        BroadcastMessageBatches = RMAPIH.GetRentManagerData(RestURL, APIToken, RelativeURL)

        DataRsp.ProcessRMAPIError(BroadcastMessageBatches, False)

        ' The table schema and row conversion are built only when ReturnDatatable is True; with
        ' the default False, only the call's status is processed.
        If ReturnDatatable = True Then

            Dim BroadcastMessageBatchesDT As New DataTable
            BroadcastMessageBatchesDT.Columns.Add("BroadcastType", System.Type.GetType("System.String"))
            BroadcastMessageBatchesDT.Columns.Add("IsCancelled", System.Type.GetType("System.Boolean"))
            BroadcastMessageBatchesDT.Columns.Add("CreateUserID", System.Type.GetType("System.Int32"))
            BroadcastMessageBatchesDT.Columns.Add("OutgoingTextID", System.Type.GetType("System.Int32"))
            BroadcastMessageBatchesDT.Columns.Add("MessageDescription", System.Type.GetType("System.String"))
            BroadcastMessageBatchesDT.Columns.Add("MessageName", System.Type.GetType("System.String"))
            BroadcastMessageBatchesDT.Columns.Add("NDTTextBroadcastBatchID", System.Type.GetType("System.Int32"))
            BroadcastMessageBatchesDT.Columns.Add("ScheduledDate", System.Type.GetType("System.DateTime"))
            BroadcastMessageBatchesDT.Columns.Add("ScriptingType", System.Type.GetType("System.String"))
            BroadcastMessageBatchesDT.Columns.Add("NDTBroadcastBatchDetailID", System.Type.GetType("System.Int32"))
            BroadcastMessageBatchesDT.Columns.Add("NDTBroadcastBatchID", System.Type.GetType("System.Int32"))
            BroadcastMessageBatchesDT.Columns.Add("Name", System.Type.GetType("System.String"))
            BroadcastMessageBatchesDT.Columns.Add("PhoneNumber", System.Type.GetType("System.String"))
            BroadcastMessageBatchesDT.Columns.Add("ParentType", System.Type.GetType("System.String"))
            BroadcastMessageBatchesDT.Columns.Add("ParentID", System.Type.GetType("System.Int32"))
            BroadcastMessageBatchesDT.Columns.Add("MessageText", System.Type.GetType("System.String"))
            BroadcastMessageBatchesDT.Columns.Add("UserID", System.Type.GetType("System.Int32"))
            BroadcastMessageBatchesDT.Columns.Add("Username", System.Type.GetType("System.String"))
            BroadcastMessageBatchesDT.Columns.Add("Lastname", System.Type.GetType("System.String"))
            BroadcastMessageBatchesDT.Columns.Add("Firstname", System.Type.GetType("System.String"))

            If DataRsp.ReturnCode = 0 And Not String.IsNullOrEmpty(BroadcastMessageBatches.ReturnData) Then

                Dim resultsAry As JArray = JArray.Parse(BroadcastMessageBatches.ReturnData)

                ' The query selects each batch token unchanged and hands the sequence to
                ' DataStructureHelper for conversion.
                Dim BroadcastMessageBatchesTokens = From bc In resultsAry Select bc

                Dim DSH As New DataStructureHelper
                DSH.LINQResultToDataTable(BroadcastMessageBatchesTokens)

            End If

        End If

        Return DataRsp

    End Function

    ''' <summary>
    ''' Matches the batch fields requested by GetTextBroadcastBatchesForDateRange, with the embedded
    ''' detail records held as a list.
    ''' </summary>
    Public Class NDTTextBroadcastBatchesModel

        Public Property NDTTextBroadcastBatchID As Integer
        Public Property BroadcastType As String
        Public Property MessageName As String
        Public Property MessageDescription As String
        Public Property ScriptingType As String
        Public Property ScheduledDate As DateTime
        Public Property IsCancelled As Boolean
        Public Property CreateUserID As Integer
        ''' <summary>
        ''' The constructor creates this list, so it starts empty rather than Nothing for a batch
        ''' with no details.
        ''' </summary>
        Public Property NDTBroadcastBatchDetails As List(Of NDTBroadcastBatchDetailsModel)

        ' Created so that FromJsonTo(Of T) doesn't have issues with inialization of a List(Of NDTBroadcastBatchDetailsModel)
        ' Instantiate in constructor
        Public Sub New()

            NDTBroadcastBatchDetails = New List(Of NDTBroadcastBatchDetailsModel)

        End Sub

    End Class

    ''' <summary>
    ''' One recipient entry of a broadcast batch; the fields match those requested inside
    ''' NDTBroadcastBatchDetails(...).
    ''' </summary>
    Public Class NDTBroadcastBatchDetailsModel

        Public Property NDTBroadcastBatchDetailID As Integer
        Public Property NDTBroadcastBatchID As Integer
        Public Property Name As String
        Public Property PhoneNumber As String
        Public Property ParentType As String
        Public Property ParentID As Integer
        Public Property MessageText As String

    End Class

    ''' <summary>
    ''' Pairs a PFDataResponse with the recipient's name and phone number, so one send result can be
    ''' tied to its recipient.
    ''' </summary>
    Public Class TextResponse

        Public Property PFDataRsp As PFDataResponse
        Public Property Name As String
        Public Property PhoneNumber As String

    End Class

    ''' <summary>
    ''' GetTextMessages takes this value as its Direction parameter.
    ''' </summary>
    Public Enum TextMessageDirection

        Incoming
        Outgoing
        IncomingAndOutgoing

    End Enum

End Class
