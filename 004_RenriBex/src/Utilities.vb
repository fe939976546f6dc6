' Creates a vendor on one API connection from a property read through a second connection, and
' defines the response envelope that the API wrappers return. PFDataResponse holds a return code,
' an error message and the payload in several typed slots. A caller fills it from an HTTP reply
' with ProcessRMAPIError for JSON APIs or ProcessC2MAPIError for XML APIs, which map the status to
' return code 0 for success or a negative code for failure. CreateDatatableFromResponse can then
' turn a successful JSON object reply into an ID/name table. Callers must check ReturnCode,
' because both Process methods return 0 whatever the outcome.
Imports ICSharpCode.SharpZipLib.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Security.Cryptography


Public Class PFAdminSystem

    ''' <summary>
    ''' Payment method assigned to every vendor built by CreateAlvinexVendorForClient, the only
    ''' place in the class that reads it.
    ''' </summary>
    Private sAlvinexVendorDefaultPaymentMethod As String = "ACH"

    Public Sub New()
        ' Nothing needed at the moment
    End Sub


    ''' <summary>
    ''' Reads one property through the second URL/token pair, then reads address and phone number
    ''' types and creates the vendor through the first pair. Return codes are -1 when the property
    ''' lookup does not give exactly one row, -2 when there are no address types, -3 when there are
    ''' no phone types, and otherwise the vendor Create call's own code. That code can also be
    ''' negative, so callers should use ErrorMessage to tell the cases apart. ReturnDataAsString
    ''' holds the property name only when Create was attempted.
    ''' </summary>
    Public Function CreateAlvinexVendorForClient(ByVal RentManagerRestURL As String, ByVal ApiToken As String, ByVal AlvinexRentManagerRestURL As String, ByVal AlvinexAPIToken As String, ByVal AlvinexPropertyID As Integer) As PFDataResponse
        Dim ReturnObject As New PFDataResponse
        Dim oProperties As New Properties
        Dim dtAlvinexPropertyDetail As DataTable = oProperties.GetProperty(AlvinexRentManagerRestURL, AlvinexAPIToken, AlvinexPropertyID, False, True, True)

        ' Zero rows and two or more rows are both treated as a lookup failure, because every
        ' vendor field below is copied from row 0.
        If dtAlvinexPropertyDetail.Rows.Count = 1 Then

            Dim dtAddressTypes As DataTable
            Dim dtPhoneNumberTypes As DataTable
            Dim drFirstAddressType As DataRow
            Dim drFirstPhoneNumberType As DataRow
            Dim oVendor As New Vendor
            dtAddressTypes = oVendor.GetAddressTypes(RentManagerRestURL, ApiToken)

            If dtAddressTypes.Rows.Count > 0 Then

                ' OrderBy sorts ascending and is stable, so the type with the lowest SortOrder
                ' wins. On a tie, the row that comes first in the table is used.
                drFirstAddressType = dtAddressTypes.AsEnumerable.OrderBy(Function(x) x("SortOrder")).FirstOrDefault
                dtPhoneNumberTypes = oVendor.GetPhoneNumberTypes(RentManagerRestURL, ApiToken)

                If dtPhoneNumberTypes.Rows.Count > 0 Then

                    ' Phone types are fetched only after address types are found, so an address
                    ' type failure returns -2 without a second call.
                    drFirstPhoneNumberType = dtPhoneNumberTypes.AsEnumerable.OrderBy(Function(x) x("SortOrder")).FirstOrDefault

                    ' Name and Payee both take the property name, and the address and contact
                    ' fields come from the same single property row. The one address and the one
                    ' phone number are both marked primary. Every ID, including the PropertyID of
                    ' the single VendorProperties entry, is set to -1, and DefaultTermID and
                    ' DefaultAccountID are also -1.
                    oVendor = New Vendor With {.Name = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("Name"), .VendorID = -1,
                        .Payee = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("Name"), .IsActive = True, .DefaultTermID = -1, .DefaultAccountID = -1,
                        .PaymentMethod = sAlvinexVendorDefaultPaymentMethod, .Addresses = New List(Of Address) From {New Address With {.AddressID = -1,
                        .AddressTypeID = CInt(drFirstAddressType("AddressTypeID")), .Fmt_Address = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("Address"),
                        .Street = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("Street"), .City = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("City"),
                        .State = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("State"), .PostalCode = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("PostalCode"),
                        .IsPrimary = True}}, .Contact = New Contact With {.ContactID = -1, .ContactTypeID = -1, .ParentID = -1, .Email = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("Email"),
                        .PhoneNumbers = New List(Of PhoneNumber) From {New PhoneNumber With {.PhoneNumberID = -1, .PhoneNumberTypeID = CInt(drFirstPhoneNumberType("PhoneNumberTypeID")),
                        .PhoneNumber = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("PhoneNumber"), .ParentID = -1, .IsPrimary = True, .IsTextReady = False}}}, .VendorProperties = New List(Of Vendor.VendorPropertiesModel) From {New Vendor.VendorPropertiesModel With {.PropertyID = -1}}}
                    Dim ResponseVendor As PFDataResponse = oVendor.Create(RentManagerRestURL, ApiToken)

                    ' A nonzero code from Create is passed up unchanged together with its message.
                    If ResponseVendor.ReturnCode <> 0 Then

                        ' If there was an error creating the vendor for an existing Alvinex property, Log the Exception and return the Error
                        ReturnObject.ReturnCode = ResponseVendor.ReturnCode
                        ReturnObject.ErrorMessage = ResponseVendor.ErrorMessage
                        ReturnObject.ReturnDataAsString = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("Name")
                        Return ReturnObject
                    Else

                        ReturnObject.ReturnCode = 0
                        ReturnObject.ErrorMessage = String.Empty
                        ReturnObject.ReturnDataAsString = dtAlvinexPropertyDetail.AsEnumerable.ElementAtOrDefault(0)("Name")
                        Return ReturnObject
                    End If
                Else

                    ' Includes the row count in the message, so an empty type list shows as
                    ' "RowCount = 0".
                    ReturnObject.ReturnCode = -3
                    ReturnObject.ErrorMessage = "Error retrieving vendor phone number types (RowCount = " & dtPhoneNumberTypes.Rows.Count.ToString & ")."
                    Return ReturnObject
                End If
            Else

                ReturnObject.ReturnCode = -2
                ReturnObject.ErrorMessage = "Error retrieving vendor address types (RowCount = " & dtAddressTypes.Rows.Count.ToString & ")."
                Return ReturnObject
            End If
        Else

            ReturnObject.ReturnCode = -1
            ReturnObject.ErrorMessage = "Error retrieving property management property (RowCount = " & dtAlvinexPropertyDetail.Rows.Count.ToString & ")."
            Return ReturnObject
        End If
    End Function

End Class


''' <summary>
''' Adds a typed list to the base envelope. The base constructor runs first, so a new instance also
''' starts with ReturnCode -1 and "Unknown Error". ValueList stays Nothing until a caller sets it.
''' </summary>
Public Class PFDataResponse(Of T)
    Inherits PFDataResponse

    Public Sub New()
        ' Nothing needed at the moment
    End Sub


    Private _ValueList As List(Of T)

    Public Property ValueList As List(Of T)
        Get
            Return _ValueList
        End Get
        Set(ByVal value As List(Of T))
            _ValueList = value
        End Set
    End Property

End Class


''' <summary>
''' Starts in a failed state, so an envelope that no caller updates reads as ReturnCode -1 with
''' "Unknown Error".
''' </summary>
Public Class PFDataResponse
    Implements Alvinex.Core.Models.Common.IPFDataResponse

    Public Sub New()
        ReturnCode = -1
        ErrorMessage = "Unknown Error"
    End Sub

    Private _ReturnCode As Integer
    Private _ErrorMessage As String
    ''' <summary>
    ''' Filled by ProcessC2MAPIError from the reply's status element, or -999 when that element is
    ''' empty or not numeric.
    ''' </summary>
    Private _Click2MailStatus As Integer
    ''' <summary>
    ''' Set to the reply's id element only on a 200/201/202/204 reply, and to 0 otherwise.
    ''' </summary>
    Private _Click2MailID As Integer
    Private _HttpStatus As System.Net.HttpStatusCode
    Private _ReturnDataAsJSON As String
    Private _ReturnDataAsXML As String
    Private _ReturnDataAsDataTable As DataTable
    Private _ReturnDataAsString As String
    Private _ReturnDataAsInteger As Integer
    Private _ReturnDataAsBoolean As Boolean
    Private _ReturnDataAsDecimal As Decimal
    Private _ReturnDataAsGuid As Guid
    Private _ReturnDataAsBytes As Byte()
    ''' <summary>
    ''' Copied from the API response by ProcessRMAPIError so that paged callers can follow link
    ''' headers.
    ''' </summary>
    Private _Pagination As Alvinex.Core.Models.RentManager.ILinkHeader

    Public Property ReturnCode As Integer Implements Alvinex.Core.Models.Common.IPFDataResponse.ReturnCode
        Get
            Return _ReturnCode
        End Get
        Set(ByVal value As Integer)
            _ReturnCode = value
        End Set
    End Property

    Public Property ErrorMessage As String Implements Alvinex.Core.Models.Common.IPFDataResponse.ErrorMessage
        Get
            Return _ErrorMessage
        End Get
        Set(ByVal value As String)
            _ErrorMessage = value
        End Set
    End Property

    Public Property Click2MailStatus As Integer Implements Alvinex.Core.Models.Common.IPFDataResponse.Click2MailStatus
        Get
            Return _Click2MailStatus
        End Get
        Set(ByVal value As Integer)
            _Click2MailStatus = value
        End Set
    End Property

    Public Property Click2MailID As Integer Implements Alvinex.Core.Models.Common.IPFDataResponse.Click2MailID
        Get
            Return _Click2MailID
        End Get
        Set(ByVal value As Integer)
            _Click2MailID = value
        End Set
    End Property

    Public Property HttpStatus As System.Net.HttpStatusCode Implements Alvinex.Core.Models.Common.IPFDataResponse.HttpStatus
        Get
            Return _HttpStatus
        End Get
        Set(ByVal value As System.Net.HttpStatusCode)
            _HttpStatus = value
        End Set
    End Property

    Public Property ReturnDataAsJSON As String Implements Alvinex.Core.Models.Common.IPFDataResponse.ReturnDataAsJSON
        Get
            Return _ReturnDataAsJSON
        End Get
        Set(ByVal value As String)
            _ReturnDataAsJSON = value
        End Set
    End Property

    Public Property ReturnDataAsXML As String Implements Alvinex.Core.Models.Common.IPFDataResponse.ReturnDataAsXML
        Get
            Return _ReturnDataAsXML
        End Get
        Set(ByVal value As String)
            _ReturnDataAsXML = value
        End Set
    End Property

    Public Property ReturnDataAsDataTable As DataTable Implements Alvinex.Core.Models.Common.IPFDataResponse.ReturnDataAsDataTable
        Get
            Return _ReturnDataAsDataTable
        End Get
        Set(ByVal value As DataTable)
            _ReturnDataAsDataTable = value
        End Set
    End Property

    Public Property ReturnDataAsString As String Implements Alvinex.Core.Models.Common.IPFDataResponse.ReturnDataAsString
        Get
            Return _ReturnDataAsString
        End Get
        Set(ByVal value As String)
            _ReturnDataAsString = value
        End Set
    End Property

    Public Property ReturnDataAsInteger As Integer Implements Alvinex.Core.Models.Common.IPFDataResponse.ReturnDataAsInteger
        Get
            Return _ReturnDataAsInteger
        End Get
        Set(ByVal value As Integer)
            _ReturnDataAsInteger = value
        End Set
    End Property

    Public Property ReturnDataAsBoolean As Boolean Implements Alvinex.Core.Models.Common.IPFDataResponse.ReturnDataAsBoolean
        Get
            Return _ReturnDataAsBoolean
        End Get
        Set(ByVal value As Boolean)
            _ReturnDataAsBoolean = value
        End Set
    End Property

    Public Property ReturnDataAsDecimal As Decimal Implements Alvinex.Core.Models.Common.IPFDataResponse.ReturnDataAsDecimal
        Get
            Return _ReturnDataAsDecimal
        End Get
        Set(ByVal value As Decimal)
            _ReturnDataAsDecimal = value
        End Set
    End Property

    Public Property ReturnDataAsGuid As Guid Implements Alvinex.Core.Models.Common.IPFDataResponse.ReturnDataAsGuid
        Get
            Return _ReturnDataAsGuid
        End Get
        Set(ByVal value As Guid)
            _ReturnDataAsGuid = value
        End Set
    End Property

    Public Property ReturnDataAsBytes As Byte() Implements Alvinex.Core.Models.Common.IPFDataResponse.ReturnDataAsBytes
        Get
            Return _ReturnDataAsBytes
        End Get
        Set(ByVal value As Byte())
            _ReturnDataAsBytes = value
        End Set
    End Property

    Public Property Pagination As Alvinex.Core.Models.RentManager.ILinkHeader Implements Alvinex.Core.Models.Common.IPFDataResponse.Pagination
        Get
            Return _Pagination
        End Get
        Set(ByVal value As Alvinex.Core.Models.RentManager.ILinkHeader)
            _Pagination = value
        End Set
    End Property

    ''' <summary>
    ''' Copies the status, raw body and pagination, then maps the status. 200, 201 and 204 give 0.
    ''' 206 gives 0 when usePaging is set and -1 otherwise. 401 gives -3, and every other status,
    ''' 202 included, gives -2. For a 404 whose body is "Not found", JSON parsing throws and the
    ''' catch leaves jsonError as Nothing, so ErrorMessage becomes "HTTP Status: NotFound; Message:
    ''' Not found".
    ''' </summary>
    Public Function ProcessRMAPIError(apiResponse As Alvinex.Core.Models.Common.IRMAPIResponse, Optional usePaging As Boolean = False) As Integer Implements Alvinex.Core.Models.Common.IPFDataResponse.ProcessRMAPIError

        ' Set HttpStatus and ReturnDataAsJSON
        HttpStatus = apiResponse.HttpStatus
        ReturnDataAsJSON = apiResponse.ReturnData
        Pagination = apiResponse.Pagination
        Dim jsonError As RMAPIError
        ' Set ReturnCode based on HttpStatus
        Select Case apiResponse.HttpStatus
            Case System.Net.HttpStatusCode.OK,
                 System.Net.HttpStatusCode.Created,
                 System.Net.HttpStatusCode.NoContent
                ' 200, 201, and 204 success cases
                ReturnCode = 0
                ErrorMessage = ""
            Case System.Net.HttpStatusCode.PartialContent
                ' 206 indicates success, but usePaging controls whether it is an error or success
                ' If usePaging is ON, LinkHeader Pagination will be populated and a value will be returned in ReturnDataAsDataTable
                ' If usePaging is OFF, this is an error condition. The error data in the JSON will be in the ReturnDataAsDataTable
                If Not usePaging Then
                    ' Without paging a 206 counts as an error. A body that cannot be parsed falls
                    ' back to the status name alone, and unlike the default branch the raw text is
                    ' not appended.
                    Try
                        jsonError = JsonConvert.DeserializeObject(Of RMAPIError)(apiResponse.ReturnData)
                    Catch ex As Exception
                        jsonError = Nothing
                    End Try
                    ReturnCode = -1
                    If Not IsNothing(jsonError) Then
                        ErrorMessage = "HTTP Status: " & apiResponse.HttpStatus.ToString.ToString() & vbCrLf & _
                                       "Error Code: " & jsonError.ErrorCode.ToString() & vbCrLf & _
                                       "Developer Message: " & jsonError.DeveloperMessage & vbCrLf & _
                                       "Exception: " & jsonError.Exception & vbCrLf & _
                                       "MoreInfoUri: " & jsonError.MoreInfoUri & vbCrLf & _
                                       "User Message: " & jsonError.UserMessage & vbCrLf & _
                                       "Message: " & jsonError.Message
                    Else
                        ErrorMessage = "HTTP Status: " & apiResponse.HttpStatus.ToString.ToString()
                    End If
                Else
                    ReturnCode = 0
                    ErrorMessage = ""
                End If
            ' The 401 body is used verbatim as the message, so it may be empty or Nothing.
            Case System.Net.HttpStatusCode.Unauthorized
                ' 401 indicates authentication failure
                ReturnCode = -3
                ErrorMessage = apiResponse.ReturnData
            Case Else
                ' All other cases indicate failure
                Try
                    jsonError = JsonConvert.DeserializeObject(Of RMAPIError)(apiResponse.ReturnData)
                Catch ex As Exception
                    jsonError = Nothing
                End Try
                ReturnCode = -2
                If Not IsNothing(jsonError) Then
                    ErrorMessage = "HTTP Status: " & apiResponse.HttpStatus.ToString.ToString() & vbCrLf & _
                                   "Error Code: " & jsonError.ErrorCode.ToString() & vbCrLf & _
                                   "Developer Message: " & jsonError.DeveloperMessage & vbCrLf & _
                                   "Exception: " & jsonError.Exception & vbCrLf & _
                                   "MoreInfoUri: " & jsonError.MoreInfoUri & vbCrLf & _
                                   "User Message: " & jsonError.UserMessage & vbCrLf & _
                                   "Message: " & jsonError.Message
                ElseIf String.IsNullOrEmpty(apiResponse.ReturnData) Then
                    ErrorMessage = "HTTP Status: " & apiResponse.HttpStatus.ToString.ToString()
                Else
                    ErrorMessage = "HTTP Status: " & apiResponse.HttpStatus.ToString.ToString() & "; Message: " & apiResponse.ReturnData
                End If
        End Select

        ' The outcome lives in ReturnCode. The function result is always 0 and carries no status.
        Return 0

    End Function

    ''' <summary>
    ''' Parses the status and description from the XML body before branching, so Click2MailStatus is
    ''' set for every reply. 200, 201, 202 and 204 give 0, 206 gives -1 and anything else gives -2.
    ''' ErrorMessage is filled even on success, because it carries the status and description text
    ''' in every branch.
    ''' </summary>
    Public Function ProcessC2MAPIError(ByVal apiResponse As RMAPIResponse) As Integer

        Dim errorResponse As New C2MAPIError()

        ' Set HttpStatus and ReturnDataAsXML
        HttpStatus = apiResponse.HttpStatus
        ReturnDataAsXML = apiResponse.ReturnData
        ' Extract Click2Mail error information from reponse XML
        errorResponse.status = GetClick2MailReturnStatus(Me.ReturnDataAsXML)
        errorResponse.description = GetClick2MailReturnDescription(Me.ReturnDataAsXML)
        Click2MailStatus = errorResponse.status

        ' Set ReturnCode based on HttpStatus
        Select Case apiResponse.HttpStatus
            Case System.Net.HttpStatusCode.OK,
                 System.Net.HttpStatusCode.Created,
                 System.Net.HttpStatusCode.Accepted,
                 System.Net.HttpStatusCode.NoContent
                ' 200, 201, 202, and 204 success cases
                ReturnCode = 0
                ' The id is read only on success. The failure branches reset Click2MailID to 0 so
                ' that a value from an earlier reply does not survive.
                Click2MailID = GetClick2MailID(ReturnDataAsXML)
                ErrorMessage = "HTTP Status: " & apiResponse.HttpStatus.ToString.ToString() & vbCrLf &
                    "Status: " & errorResponse.status.ToString() & vbCrLf &
                    "Description: " & errorResponse.description
            Case System.Net.HttpStatusCode.PartialContent
                ReturnCode = -1
                Click2MailID = 0
                ErrorMessage = "HTTP Status: " & apiResponse.HttpStatus.ToString.ToString() & vbCrLf &
                    "Status: " & errorResponse.status.ToString() & vbCrLf &
                    "Description: " & errorResponse.description
            Case Else
                ' All other cases indicate failure
                ReturnCode = -2
                Click2MailID = 0
                ErrorMessage = "HTTP Status: " & apiResponse.HttpStatus.ToString.ToString() & vbCrLf &
                    "Status: " & errorResponse.status.ToString() & vbCrLf &
                    "Description: " & errorResponse.description
        End Select

        Return 0

    End Function

    ''' <summary>
    ''' Gives -999 when the status text is empty or not numeric. For example, "0" gives 0 and "abc"
    ''' gives -999. Because the operator is And rather than AndAlso, both checks are always
    ''' evaluated.
    ''' </summary>
    Private Function GetClick2MailReturnStatus(ByVal XML As String) As Integer
        Dim lStatus As Integer
        Dim oXMLHelper As New XMLHelper
        Dim sStatus As String = oXMLHelper.GetXMLElementValue(XML, "status")

        If sStatus.Length > 0 And IsNumeric(sStatus) Then
            lStatus = Convert.ToInt32(sStatus)
        Else
            lStatus = -999
        End If

        Return lStatus
    End Function

    ''' <summary>
    ''' Falls back to "Unknown Error", the same text as the constructor default, when the
    ''' description element is empty.
    ''' </summary>
    Private Function GetClick2MailReturnDescription(ByVal XML As String) As String
        Dim sDescription As String
        Dim oXMLHelper As New XMLHelper

        sDescription = oXMLHelper.GetXMLElementValue(XML, "description")
        If sDescription.Length <= 0 Then
            sDescription = "Unknown Error"
        End If

        Return sDescription
    End Function

    ''' <summary>
    ''' An empty id gives 0, the same value the failure branches of ProcessC2MAPIError assign.
    ''' </summary>
    Private Function GetClick2MailID(ByVal XML As String) As Integer
        Dim lID As Integer
        Dim oXMLHelper As New XMLHelper
        Dim sID As String = oXMLHelper.GetXMLElementValue(XML, "id")

        If sID.Length > 0 Then
            lID = Convert.ToInt32(sID)
        Else
            lID = 0
        End If

        Return lID
    End Function

    ''' <summary>
    ''' Builds a two-column table with an Int32 ID column and a String name column. It fills rows
    ''' only when ReturnCode is 0 and there is JSON text; otherwise it returns the empty table with
    ''' its columns. The JSON must be an object whose keys are integer text. For
    ''' {"0":"NotSet","1":"Cash","2":"Card"} with IncludeNotSet False, the rows are (1, Cash) and
    ''' (2, Card).
    ''' </summary>
    Public Function CreateDatatableFromResponse(ByVal IDColumn As String, ByVal NameColumn As String, Optional ByVal SortColumn As String = "", Optional ByVal IncludeNotSet As Boolean = False) As DataTable
        Dim dt As DataTable = New DataTable
        dt.Columns.Add(IDColumn, Type.GetType("System.Int32"))
        dt.Columns.Add(NameColumn, Type.GetType("System.String"))

        If Me.ReturnCode = 0 And Not String.IsNullOrEmpty(Me.ReturnDataAsJSON) Then
            Dim oReturnValue As JObject
            Dim dr As DataRow

            ' JObject.Parse accepts only a JSON object, so an array or scalar body throws here
            ' rather than giving an empty table.
            oReturnValue = JObject.Parse(Me.ReturnDataAsJSON)

            ' Each top-level property becomes one row, and the rows keep the order in which the
            ' properties appear in the JSON.
            For Each item As KeyValuePair(Of String, JToken) In oReturnValue
                ' An entry is skipped only when its value is the exact text "NotSet" and
                ' IncludeNotSet is False. Every other entry is added.
                If CType(item.Value, String) = "NotSet" And IncludeNotSet = False Then
                    ' Do nothing, skip over when NOT ALLOWED.
                Else
                    dr = dt.NewRow
                    ' The string key is stored in the Int32 column, and the DataRow converts it,
                    ' so a non-numeric key fails at this point.
                    dr(IDColumn) = item.Key
                    dr(NameColumn) = item.Value
                    dt.Rows.Add(dr)
                End If
            Next
        End If

        Dim returnTable As DataTable
        ' SortColumn is a DataView sort expression such as "Name DESC" and must name one of the
        ' two columns. ToTable returns a sorted copy, and an empty SortColumn leaves the JSON
        ' order unchanged.
        If SortColumn.Length > 0 Then
            Dim oDataView As New DataView(dt)
            oDataView.Sort = SortColumn
            returnTable = oDataView.ToTable
        Else
            returnTable = dt
        End If

        Return returnTable

    End Function

End Class
