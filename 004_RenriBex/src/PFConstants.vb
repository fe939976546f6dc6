''' <summary>
''' Holds the user name and key for the address parser license.
''' </summary>
Public Class PfConstants
    Public Class AddressParserLicense
        Public Const UserName As String = "Sample Licensee 000000"
        Public Const Key As String = "ADDRESS_PARSER_LICENSE_KEY"
    End Class


End Class
