' Wraps prospect operations against the REST API reached through RentManagerAPIHelper and related
' listing classes. MoveIn and AddProspectHistoryNote serialize a model to JSON, POST it, and hand
' back only the error status folded into a PFDataResponse. GetProspectAddressTypes reads a JSON
' array into a DataTable sorted by SortOrder. The two recipient searches and the bulk history-note
' method pass their arguments straight to ProspectListing, ProspectContactListing and
' RentManagerAttachNotesToHistory. The nested classes are payload shapes whose property names
' become JSON keys when serialized.
Imports Alvinex.Core
Imports Alvinex.Core.BlobStorage
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Public Class Prospects

#Region "Public Properties"
    Public Property ProspectID As Integer
    Public Property PropertyID As Integer
    Public Property ProspectLostReasonID As Integer
    Public Property UserDefinedValues As New List(Of UserDefinedFields)
    ''' <summary>
    ''' Created with the instance, so code that reads ProspectLostReason after New does not meet
    ''' Nothing unless the property is replaced.
    ''' </summary>
    Public Property ProspectLostReason As New ProspectLostReasons

#End Region

#Region "Public Sub New"

    Public Sub New()

    End Sub

#End Region

#Region "Public Custom Class"
    Public Class ProspectLostReasons
        Public Property ProspectLostReasonID As Integer
        Public Property CreateDate As Date

    End Class
    ''' <summary>
    ''' MoveIn serializes this whole object as the request body, so every property here is sent,
    ''' including the empty lists created by New; renaming a property changes its JSON key.
    ''' </summary>
    Public Class MoveInModel
        Public Property Name As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property RentDueDay As Integer
        Public Property RentPeriod As Integer
        Public Property PropertyID As Integer
        Public Property Leases As New List(Of Leases.MoveInLeaseModel)
        Public Property Addresses As New List(Of Address)
        Public Property Charges As New List(Of Charge.MoveInModel)
        Public Property RecurringCharges As New List(Of RecurringCharge.MoveInModel)
        Public Property UserDefinedValues As New List(Of UserDefinedFields)
    End Class
#End Region

#Region "Public Methods"

    Public Function MoveIn(RestURL As String, APIToken As String, ProspectID As Integer, Prospect As MoveInModel) As PFDataResponse
        Dim _Response As New PFDataResponse
        Dim _RentalManagerAPI As New RentManagerAPIHelper
        Dim _ApiMethod As String
        Dim _ApiContent As String
        Dim _RMAPiResponse As RMAPIResponse

        ' The prospect is identified only by the ProspectID argument in the URL, not by anything
        ' in the model. The embeds list asks for related records in the reply, but the reply body
        ' is not read here; callers get only the status set by ProcessRMAPIError.
        _ApiMethod = $"/Prospects/" & ProspectID.ToString & "/MoveIn?embeds=Leases.LeaseRenewals,Leases.LeaseRenewals.UserDefinedValues,Leases,Addresses,Charges,RecurringCharges,UserDefinedValues"
        _ApiContent = JsonConvert.SerializeObject(Prospect)
        _RMAPiResponse = _RentalManagerAPI.PostRentManagerData(RestURL, APIToken, _ApiMethod, _ApiContent, Nothing)

        _Response.ProcessRMAPIError(_RMAPiResponse, False)

        Return _Response
    End Function

    Public Function GetProspectsForPropertiesAndStatuses(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties), ProspectStatusList As List(Of ProspectStatuses), AddressTypeID As Integer) As DataTable
        Dim _TheSearch As New ProspectListing(RestURL, APIToken, PropertyIDs, ProspectStatusList, AddressTypeID)
        Return _TheSearch.GetRecipientsForPropertiesAndStatuses
    End Function

    Public Function GetProspectAddressTypes(RestURL As String, APIToken As String) As DataTable
        Dim _RentManagerHelper As New RentManagerAPIHelper
        Dim _Response As New PFDataResponse
        Dim _APIAction As String
        Dim _RMAPIResp As RMAPIResponse
        Dim _ReturnTable As New DataTable
        Dim _SortedTable As DataTable

        _APIAction = $"/Prospects/AddressTypes"
        _RMAPIResp = _RentManagerHelper.GetRentManagerData(RestURL, APIToken, _APIAction)
        _Response.ProcessRMAPIError(_RMAPIResp, False)

        ' The columns exist before the success check, so an error or empty reply yields an empty
        ' but correctly shaped table, which still passes through the sort below.
        _ReturnTable.Columns.Add("AddressTypeID", Type.GetType("System.Int32"))
        _ReturnTable.Columns.Add("Name", Type.GetType("System.String"))
        _ReturnTable.Columns.Add("Description", Type.GetType("System.String"))
        _ReturnTable.Columns.Add("SortOrder", Type.GetType("System.Int32"))

        If _Response.ReturnCode = 0 And Not String.IsNullOrEmpty(_RMAPIResp.ReturnData) Then
            ' We got something back so parse it.
            Dim _JSONResponse As JArray
            _JSONResponse = JArray.Parse(_RMAPIResp.ReturnData)
            For Each _ResponseLine As JObject In _JSONResponse
                Dim _NewRow As DataRow
                _NewRow = _ReturnTable.NewRow

                _NewRow("AddressTypeID") = _ResponseLine("AddressTypeID")
                _NewRow("Name") = _ResponseLine("Name")
                _NewRow("Description") = _ResponseLine("Description")
                _NewRow("SortOrder") = _ResponseLine("SortOrder")

                _ReturnTable.Rows.Add(_NewRow)
            Next
        End If

        ' Now sort the table
        Dim _DataView As New DataView(_ReturnTable)
        ' The view sorts ascending by SortOrder, and ToTable copies the result into a new table.
        ' For example, rows arriving with SortOrder 3, 1, 2 are returned as 1, 2, 3.
        _DataView.Sort = "SortOrder"
        _SortedTable = _DataView.ToTable

        Return _SortedTable
    End Function

    Public Function AddProspectHistoryNote(RestURL As String, APIToken As String, ProspectID As Integer, NoteText As String, HistoryCategoryID As Integer) As PFDataResponse
        Dim _Response As New PFDataResponse
        Dim _History As New History
        Dim _Attachment As New Attachment
        Dim _RMAPIResp As RMAPIResponse
        Dim _RMAPIHelper As New RentManagerAPIHelper
        Dim _JSONContent As String
        Dim _APIMethod As String


        ' The note is tied to the prospect twice: by ParentID in the body and by the ID in the URL
        ' built below, and both come from the same argument.
        _History.HistoryDate = Date.Now
        _History.HistoryID = -1
        _History.Note = NoteText
        _History.ParentID = ProspectID
        _History.HistoryCategoryID = HistoryCategoryID

        ' With Unspecified handling, Json.NET writes the Date.Now value without a time zone
        ' offset, so the API receives the local clock time as it stands.
        Dim _JsonSettings As New JsonSerializerSettings With {
            .DateTimeZoneHandling = DateTimeZoneHandling.Unspecified
         }
        _JSONContent = JsonConvert.SerializeObject(_History, _JsonSettings)
        _APIMethod = $"/Prospects/" & ProspectID.ToString & "/HistoryNotes"
        _RMAPIResp = _RMAPIHelper.PostRentManagerData(RestURL, APIToken, _APIMethod, _JSONContent, Nothing)

        _Response.ProcessRMAPIError(_RMAPIResp, False)

        Return _Response
    End Function

    ''' <summary>
    ''' Produces a comma-separated ID list; for example, prospects 12 and 40 give "12,40". The
    ''' trailing comma is trimmed only when something was appended, and an empty list returns an
    ''' empty string.
    ''' </summary>
    Public Shared Function ConvertProspectListToString(ProspectList As List(Of Prospects)) As String
        Dim _String As String = String.Empty

        For Each _Prospect As Prospects In ProspectList
            _String &= _Prospect.ProspectID.ToString & ","
        Next

        If _String.Length > 0 Then
            _String = _String.TrimEnd(","c)
        End If

        Return _String
    End Function

    ''' <summary>
    ''' All arguments go unchanged to ProspectContactListing, which does the search. That includes
    ''' the defaults: ContactTypeID -1, the contact address in use, and separate envelopes.
    ''' </summary>
    Public Function GetProspectContactsForPropertiesAndStatuses(RestURL As String, APIToken As String, PropertyIDs As List(Of Properties), ProspectStatusList As List(Of ProspectStatuses), AddressTypeID As Integer, Optional ContactTypeID As Integer = -1, Optional UseContactAddress As Boolean = True, Optional ContactEnvelopOption As ContactEnvelopOption = ContactEnvelopOption.Separate) As DataTable
        Dim _TheSearch As New ProspectContactListing(RestURL, APIToken, PropertyIDs, ProspectStatusList, AddressTypeID, ContactTypeID, UseContactAddress, ContactEnvelopOption)
        Return _TheSearch.GetRecipientsForPropertiesAndStatuses
    End Function

    Public Async Function AddProspectHistoryNotes(BlobService As IBlobService, RestURL As String, APIToken As String, historyNoteAttachments As IList(Of HistoryAttachment)) As Task(Of IList(Of HistoryAttachmentResult))
        Dim _Results As IList(Of HistoryAttachmentResult)

        ' Uses one collection endpoint for every note and asks the reply to embed the attachments
        ' and their files. The awaited result list comes straight from AddNotesToHistory.
        _Results = Await New RentManagerAttachNotesToHistory(BlobService, RestURL, APIToken, "/Prospects/HistoryNotes?embeds=HistoryAttachments,HistoryAttachments.File", historyNoteAttachments).AddNotesToHistory()

        Return _Results
    End Function


#End Region

End Class
