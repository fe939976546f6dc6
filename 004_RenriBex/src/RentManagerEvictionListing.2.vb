' Typed shapes of a tenant recipient, its addresses and its color, whose field names match the
' JSON keys the listing reads when filling eviction rows.
Partial Class RentManagerEvictionListing
#Region " Address and Recipient info "
    'Used for evictions and wherever Addresses are included as part of a "Recipient".
    Protected Class Address

        ''' <summary>
        ''' Compared as text with the listing's chosen address type; when that type is 0, the
        ''' primary flag decides instead.
        ''' </summary>
        Public Property AddressTypeID As Integer

        Public Property Street As String

        Public Property City As String

        Public Property State As String

        Public Property PostalCode As String

        ''' <summary>
        ''' With no address type chosen, the first address with this flag set is picked; a missing
        ''' flag counts as False.
        ''' </summary>
        Public Property IsPrimary As Boolean

    End Class

    Protected Class Color

        Public Property ColorID As Integer

        Public Property Name As String

    End Class

    Protected Class TenantInfo

        Public Property Balance As Decimal

        Public Property TenantID As Integer

        Public Property PropertyID As Integer

        Public Property Name As String

        Public Property FirstName As String

        Public Property LastName As String

        Public Property StatementMethod As String

        Public Property Status As String

        Public Property Addresses As List(Of RentManagerEvictionListing.Address)

        ''' <summary>
        ''' Without a color object, or with an empty name, the row gets "Default".
        ''' </summary>
        Public Property Color As RentManagerEvictionListing.Color

    End Class
#End Region
End Class
