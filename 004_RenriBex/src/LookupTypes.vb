''' <summary>
''' Lookup kinds; Vendor is 0, so an unset value means Vendor.
''' </summary>
Public Enum LookupTypes
    Vendor
    [Property]
    Unit
End Enum
