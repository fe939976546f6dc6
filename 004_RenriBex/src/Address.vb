Imports Newtonsoft.Json

''' <summary>
''' An address of a Rent Manager property, vendor, owner, prospect or contact, as the API sends
''' and takes it.
''' </summary>
Public Class Address
    Public Property AddressID As Integer
    Public Property AddressTypeID As Integer
    Public Property Street As String
    Public Property City As String
    Public Property State As String
    Public Property PostalCode As String
    Public Property IsPrimary As Boolean

    ''' <summary>
    ''' The whole address formatted as one text, the API's "Address" field.
    ''' </summary>
    <JsonProperty("Address")>
    Public Property Fmt_Address As String
End Class
