' Serializes one address for an address-list request under one of two element-name sets, chosen
' per object by AddressMappingId, which is itself never written. Mapping 1 emits Firstname,
' Lastname, Postalcode and Country, and mapping 2 emits First_name, Last_name, Zip and
' Country_non-US. The second set are alias properties over the same backing fields. XmlSerializer
' calls each ShouldSerialize<Property> method before writing that element, so each value appears
' under one name. Organization, the address lines, City and State use their property names in both
' mappings.
Imports System.Xml.Serialization

Namespace C2MAddressForCreateAddressList
    <XmlRoot(ElementName:="address")>
    Public Class Address

        Private _AddressMappingId As String

        ''' <summary>
        ''' Excluded from the XML, so after deserialization through the parameterless constructor it
        ''' holds "2". The property stores text, so an integer assigned to it is converted, e.g. 1
        ''' becomes "1".
        ''' </summary>
        <XmlIgnore()>
        Public Property AddressMappingId As String
            Get
                Return _AddressMappingId
            End Get
            Set
                _AddressMappingId = Value
            End Set
        End Property

        ''' <summary>
        ''' Starting the four mapped values as String.Empty makes the selected elements appear as
        ''' empty tags. A Nothing string would make XmlSerializer drop the element altogether.
        ''' </summary>
        Public Sub New()
            Me.FirstName = String.Empty
            Me.LastName = String.Empty
            Me.PostalCode = String.Empty
            Me.Country = String.Empty

            ' Defaults to the underscore naming of mapping 2.
            Me.AddressMappingId = 2
        End Sub

        ''' <summary>
        ''' An ID other than 1 or 2, such as 3, makes both ShouldSerialize groups return False, so
        ''' no name, postal code or country elements are written.
        ''' </summary>
        Public Sub New(ByVal addressMappingId As Integer)
            Me.FirstName = String.Empty
            Me.LastName = String.Empty
            Me.PostalCode = String.Empty
            Me.Country = String.Empty

            Me.AddressMappingId = addressMappingId
        End Sub

        'Model 1 is Firstname/Lastname
        'Model 2 is First_name/Last_name
        Private _FirstName As String
        <XmlElement(ElementName:="Firstname")>
        Public Property FirstName As String
            Get
                Return _FirstName
            End Get
            Set
                _FirstName = Value
            End Set
        End Property
        ''' <summary>
        ''' XmlSerializer checks this by naming convention before writing FirstName. It has no
        ''' effect on reading, where either Firstname or First_name fills the same field.
        ''' </summary>
        Public Function ShouldSerializeFirstName() As Boolean
            Return Me.IsModel1()
        End Function

        Private _LastName As String
        <XmlElement(ElementName:="Lastname")>
        Public Property LastName As String
            Get
                Return _LastName
            End Get
            Set
                _LastName = Value
            End Set
        End Property
        Public Function ShouldSerializeLastName() As Boolean
            Return Me.IsModel1()
        End Function

        Private _PostalCode As String
        <XmlElement(ElementName:="Postalcode")>
        Public Property PostalCode As String
            Get
                Return _PostalCode
            End Get
            Set
                _PostalCode = Value
            End Set
        End Property
        Public Function ShouldSerializePostalCode() As Boolean
            Return Me.IsModel1()
        End Function

        Private _Country As String
        Public Property Country As String
            Get
                Return _Country
            End Get
            Set
                _Country = Value
            End Set
        End Property
        Public Function ShouldSerializeCountry() As Boolean
            Return Me.IsModel1()
        End Function

        ''' <summary>
        ''' Reads and writes through FirstName, so both element names share one stored value. The
        ''' First_name tag is written only under mapping 2.
        ''' </summary>
        <XmlElement(ElementName:="First_name")>
        Public Property First_Name As String
            Get
                Return Me.FirstName
            End Get
            Set
                Me.FirstName = Value
            End Set
        End Property
        Public Function ShouldSerializeFirst_Name() As Boolean
            Return Me.IsModel2()
        End Function

        <XmlElement(ElementName:="Last_name")>
        Public Property Last_Name As String
            Get
                Return Me.LastName
            End Get
            Set
                Me.LastName = Value
            End Set
        End Property
        Public Function ShouldSerializeLast_Name() As Boolean
            Return Me.IsModel2()
        End Function

        ''' <summary>
        ''' Has no XmlElement attribute, so under mapping 2 the postal code is written as a Zip
        ''' element.
        ''' </summary>
        Public Property Zip As String
            Get
                Return Me.PostalCode
            End Get
            Set
                Me.PostalCode = Value
            End Set
        End Property
        Public Function ShouldSerializeZip() As Boolean
            Return Me.IsModel2()
        End Function

        <XmlElement(ElementName:="Country_non-US")>
        Public Property CountryNonUS As String
            Get
                Return Me.Country
            End Get
            Set
                Me.Country = Value
            End Set
        End Property
        Public Function ShouldSerializeCountryNonUS() As Boolean
            Return Me.IsModel2()
        End Function

        ''' <summary>
        ''' Belongs to neither mapping: it is written whenever it is not Nothing and left out when
        ''' unset, since the constructors don't initialise it.
        ''' </summary>
        Private _Organization As String
        Public Property Organization As String
            Get
                Return _Organization
            End Get
            Set
                _Organization = Value
            End Set
        End Property

        Private _Address1 As String
        Public Property Address1 As String
            Get
                Return _Address1
            End Get
            Set
                _Address1 = Value
            End Set
        End Property

        Private _Address2 As String
        Public Property Address2 As String
            Get
                Return _Address2
            End Get
            Set
                _Address2 = Value
            End Set
        End Property

        Private _Address3 As String
        Public Property Address3 As String
            Get
                Return _Address3
            End Get
            Set
                _Address3 = Value
            End Set
        End Property

        Private _City As String
        Public Property City As String
            Get
                Return _City
            End Get
            Set
                _City = Value
            End Set
        End Property

        Private _State As String
        Public Property State As String
            Get
                Return _State
            End Get
            Set
                _State = Value
            End Set
        End Property

        ''' <summary>
        ''' Compares the text ID numerically, e.g. "1" = 1 is True. The Boolean result passes
        ''' through the Integer return type (True as -1, False as 0) and turns back into True or
        ''' False in the ShouldSerialize methods.
        ''' </summary>
        Private Function IsModel1() As Integer
            Return Me.AddressMappingId = 1
        End Function

        Private Function IsModel2() As Integer
            Return Me.AddressMappingId = 2
        End Function

    End Class
End Namespace
