''' <summary>
''' Same is 0, so an unset value of this type means Same: one envelope to the recipient's own
''' address, with the contacts' names merged onto it. The listings name that choice Merge,
''' MergePerTenant, LinkContactsShowOneEnvelop or AddressSeparate. Separate gives an envelope per
''' contact.
''' </summary>
Public Enum ContactEnvelopOption
    Same
    Separate
    Merge = Same
    MergePerTenant = Same
    LinkContactsShowOneEnvelop = Same
    AddressSeparate = Same
End Enum
