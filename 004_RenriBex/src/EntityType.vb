''' <summary>
''' Holds a single integer constant, EntityTypeProperty, set to 3.
''' </summary>
Public Class EntityType

    Public Const EntityTypeProperty As Integer = 3

End Class
