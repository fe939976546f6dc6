''' <summary>
''' Same is 0, so an unset value of this type means Same.
''' </summary>
Public Enum ContactEnvelopOption
    Same
    Separate
End Enum
