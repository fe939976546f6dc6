''' <summary>
''' Bottom is 0, so an unset value means Bottom, not Top.
''' </summary>
Public Enum VerticalAlignmentType
    Bottom
    Top
End Enum
