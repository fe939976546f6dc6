''' <summary>
''' Read-only contact type record: a numeric ID, a name and a string key.
''' </summary>
Public Interface IContactTypeAddon
    ReadOnly Property ID As Integer
    ReadOnly Property Name As String
    ReadOnly Property RentManagerKey As String
End Interface
