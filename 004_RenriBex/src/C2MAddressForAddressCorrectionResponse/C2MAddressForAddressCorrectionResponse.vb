' Describes the "addresses" reply to an address-correction request. It is a list of address
' records, each holding the returned address fields, fine and coarse correction messages, and
' standard, international and non-mailable flags.
Imports System.Xml.Serialization
Namespace C2MAddressForAddressCorrectionResponse
    Public Class address
        Public Property name As String
        Public Property address1 As String
        ''' <summary>
        ''' When address2 is Nothing, the serializer writes an empty element marked xsi:nil instead
        ''' of leaving the element out.
        ''' </summary>
        <XmlElement(IsNullable:=True)>
        Public Property address2 As String
        Public Property city As String
        Public Property state As String
        Public Property zip As String
        Public Property country As String
        Public Property fineCorrectionMessage As String
        Public Property coarseCorrectionMessage As String
        Public Property standard As Boolean
        Public Property international As Boolean
        Public Property nonMailable As Boolean
    End Class
    <XmlRoot(ElementName:="addresses")>
    Public Class addresses
        <XmlElement(ElementName:="address")>
        Public Property address As List(Of address)
    End Class
End Namespace
