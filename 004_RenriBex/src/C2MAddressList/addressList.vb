' Builds, sends and looks up address lists on the remote REST service. The public properties
' double as the XML body: CreateAddressList and CreateAddressListAsync add one address to this
' instance, serialize the whole object to XML and POST it to /addressLists. The Get methods only
' build a query path and issue a GET. Every call hands the raw RMAPIResponse to ProcessC2MAPIError
' on a new PFDataResponse and returns that object, so callers read the outcome from it. This
' instance's id and status are never updated from the response.
Imports Newtonsoft.Json
Imports System.IO
Imports System.Text

Namespace C2MAddressList
'Sample XML file for unit tests for creating an address list:

'<?xml version = "1.0" encoding="utf-8" ?>
'	<addressList>
'		<addressListName>ttp</addressListName>
'		<addressMappingId>2</addressMappingId>
'		<addresses>
'			<address>
'				<Last_name/>
'				<First_name/>
'				<Address1>123 test street</Address1>
'				<Address2/>
'				<Address3/>
'				<City>test city</City>
'				<State>OR</State>
'				<zip>97201</zip>
'			</address>
'		</addresses>
'	</addressList>

Public Class addressList

    ''' <summary>
    ''' Named status and mapping values; the mapping id field below starts at the same value 2 as
    ''' DefaultAddressMappingID.
    ''' </summary>
    Public Const StatusCodeCASSCertified As Integer = 3
    Public Const DefaultAddressMappingID As Integer = 2

    Private _id As Integer
    Private _status As Integer
    Private _description As String
    Private _statusLocation As String
    Private _addressListName As String
    Private _addressMappingId As Integer = 2    '2 = CASS
    ''' <summary>
    ''' Starts as an empty list, not Nothing, so the create methods can Add to it at once.
    ''' </summary>
    Private _addresses As New List(Of C2MAddressForCreateAddressList.address)
    Public Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property
    Public Property status() As Integer
        Get
            Return _status
        End Get
        Set(ByVal Value As Integer)
            _status = Value
        End Set
    End Property
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property
    Public Property statusLocation() As String
        Get
            Return _statusLocation
        End Get
        Set(ByVal Value As String)
            _statusLocation = Value
        End Set
    End Property
    Public Property addressListName() As String
        Get
            Return _addressListName
        End Get
        Set(ByVal Value As String)
            _addressListName = Value
        End Set
    End Property
    Public Property addressMappingId() As Integer
        Get
            Return _addressMappingId
        End Get
        Set(ByVal Value As Integer)
            _addressMappingId = Value
        End Set
    End Property
    Public Property addresses() As List(Of C2MAddressForCreateAddressList.address)
        Get
            Return _addresses
        End Get
        Set(ByVal Value As List(Of C2MAddressForCreateAddressList.address))
            _addresses = Value
        End Set
    End Property

#Region "Create Address List"
    ''' <summary>
    ''' Appends the given address to this instance's addresses before serializing, so a second call
    ''' on the same object sends both the earlier address and the new one. Use a fresh addressList
    ''' per list to send a single address.
    ''' </summary>
    Function CreateAddressList(ByVal RestURL As String, ByVal AuthInfo As String, ByVal AddressListName As String, ByVal FirstName As String, ByVal LastName As String, ByVal Address1 As String, ByVal Address2 As String, ByVal Address3 As String, ByVal City As String, ByVal State As String, ByVal ZIP As String) As PFDataResponse

        Me.addressListName = AddressListName
        Dim A As New RenriBex.C2MAddressForCreateAddressList.address
        A.First_name = FirstName
        A.Last_name = LastName
        A.Address1 = Address1
        A.Address2 = Address2
        A.Address3 = Address3
        A.City = City
        A.State = State
        A.zip = ZIP
        addresses.Add(A)
        ' Clearing the local does not remove the address, which stays in addresses and is
        ' serialized below.
        A = Nothing
        Dim D As New PFDataResponse

        Dim response As RMAPIResponse
        Dim stringwriter As New StringWriter()
        Dim xmlnamespace As New System.Xml.Serialization.XmlSerializerNamespaces()
        ' An empty prefix bound to an empty namespace keeps XmlSerializer from adding the default
        ' xmlns:xsi and xmlns:xsd attributes to the root element.
        xmlnamespace.Add(String.Empty, String.Empty)

        Dim xmlSettings As New Xml.XmlWriterSettings()
        ' Drops the leading XML declaration, so the body starts directly with the addressList
        ' element.
        xmlSettings.OmitXmlDeclaration = True

        Dim writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(stringwriter, xmlSettings)

        ' XmlSerializer writes every public read/write property, so id, status, description and
        ' statusLocation go into the body along with the name, mapping id and addresses.
        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(C2MAddressList.addressList))

        serializer.Serialize(writer, Me, xmlnamespace)

        Dim CH = New Click2MailAPIHelper

        ' The POST body is the text collected in the StringWriter. The element names come from the
        ' class and property names, so renaming a property changes the XML that is sent.
        response = CH.PostClick2MailData(RestURL, AuthInfo, "/addressLists", stringwriter.ToString)
        D.ProcessC2MAPIError(response)

        Return D

    End Function
#End Region

#Region "Get Address List"
    ''' <summary>
    ''' Fetches one list's details by numeric id. AddressType must not be Nothing, because its
    ''' Length is read. With id 42 and the default empty type, the path is
    ''' /addressLists/info/?baseAddressListId=42, and the addressType parameter is left off
    ''' entirely.
    ''' </summary>
    Function GetAddressList(ByVal RestURL As String, ByVal AuthInfo As String, ByVal AddressListID As Integer, Optional ByVal AddressType As String = "") As PFDataResponse

        Dim DataObject As New PFDataResponse

        Dim NVC As New Specialized.NameValueCollection

        Dim CH = New Click2MailAPIHelper
        Dim response As RMAPIResponse = CH.GetClick2MailData(RestURL, AuthInfo, "/addressLists/info/?baseAddressListId=" & AddressListID.ToString & If(AddressType.Length > 0, "&addressType=" & AddressType, String.Empty))
        DataObject.ProcessC2MAPIError(response)

        Return DataObject

    End Function

    ''' <summary>
    ''' Searches lists by name, page by page. The name is URL-encoded but the two numbers are not.
    ''' For example, "My List" with NumberOfLists 10 and Offset 0 gives
    ''' /addressLists/?numberOfLists=10&amp;offset=0&amp;searchkey=My+List, since
    ''' WebUtility.UrlEncode turns spaces into '+'.
    ''' </summary>
    Function GetAddressListFromName(ByVal RestURL As String, ByVal AuthInfo As String, ByVal AddressListName As String, ByVal NumberOfLists As Integer, ByVal Offset As Integer) As PFDataResponse

        Dim DataObject As New PFDataResponse

        Dim NVC As New Specialized.NameValueCollection

        Dim queryParams = "?numberOfLists=" & NumberOfLists.ToString & "&offset=" & Offset.ToString & "&searchkey=" & Net.WebUtility.UrlEncode(AddressListName)

        Dim CH = New Click2MailAPIHelper
        Dim response As RMAPIResponse = CH.GetClick2MailData(RestURL, AuthInfo, "/addressLists/" & queryParams)
        DataObject.ProcessC2MAPIError(response)

        Return DataObject

    End Function

#End Region


#Region "Create Address List Async"
    ''' <summary>
    ''' Same steps as CreateAddressList, including appending to addresses on every call; only the
    ''' POST is awaited.
    ''' </summary>
    Async Function CreateAddressListAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal AddressListName As String, ByVal FirstName As String, ByVal LastName As String, ByVal Address1 As String, ByVal Address2 As String, ByVal Address3 As String, ByVal City As String, ByVal State As String, ByVal ZIP As String) As Task(Of PFDataResponse)

        Me.addressListName = AddressListName
        Dim A As New RenriBex.C2MAddressForCreateAddressList.address
        A.First_name = FirstName
        A.Last_name = LastName
        A.Address1 = Address1
        A.Address2 = Address2
        A.Address3 = Address3
        A.City = City
        A.State = State
        A.zip = ZIP
        addresses.Add(A)
        A = Nothing

        Dim D As New PFDataResponse

        Dim response As RMAPIResponse
        Dim stringwriter As New StringWriter()
        Dim xmlnamespace As New System.Xml.Serialization.XmlSerializerNamespaces()
        xmlnamespace.Add(String.Empty, String.Empty)

        Dim xmlSettings As New Xml.XmlWriterSettings()
        xmlSettings.OmitXmlDeclaration = True

        Dim writer As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(stringwriter, xmlSettings)

        Dim serializer As New Xml.Serialization.XmlSerializer(GetType(C2MAddressList.addressList))

        serializer.Serialize(writer, Me, xmlnamespace)

        Dim CH = New Click2MailAPIHelper

        response = Await CH.PostClick2MailDataAsync(RestURL, AuthInfo, "/addressLists", stringwriter.ToString)
        D.ProcessC2MAPIError(response)

        Return D

    End Function
#End Region

#Region "Get Address List Async"
    ''' <summary>
    ''' Same path rules as GetAddressList, including the requirement that AddressType is not
    ''' Nothing; only the GET is awaited.
    ''' </summary>
    Async Function GetAddressListAsync(ByVal RestURL As String, ByVal AuthInfo As String, ByVal AddressListID As Integer, Optional ByVal AddressType As String = "") As Task(Of PFDataResponse)

        Dim DataObject As New PFDataResponse

        Dim NVC As New Specialized.NameValueCollection

        Dim CH = New Click2MailAPIHelper
        Dim response As RMAPIResponse = Await CH.GetClick2MailDataAsync(RestURL, AuthInfo, "/addressLists/info/?baseAddressListId=" & AddressListID.ToString & If(AddressType.Length > 0, "&addressType=" & AddressType, String.Empty))
        DataObject.ProcessC2MAPIError(response)

        Return DataObject

    End Function
#End Region

End Class
End Namespace
