''' <summary>
''' Two horizontal alignment choices; Left is 0, so an unset value means Left.
''' </summary>
Public Enum HorizontalAlignmentType
    Left
    Right
End Enum
