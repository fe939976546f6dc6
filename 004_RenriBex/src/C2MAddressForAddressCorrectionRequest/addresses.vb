' Maps the XML root "addresses", collecting each repeated "address" child element into the
' Addresses list.
Imports System.Xml.Serialization
Namespace C2MAddressForAddressCorrectionRequest
    <XmlRoot(ElementName:="addresses")>
    Public Class addresses
        <XmlElement(ElementName:="address")>
        Public Property Addresses As List(Of address)
    End Class
End Namespace
