''' <summary>
''' Abstract base that stores an add-on's ID, display name and RentManagerKey once at construction
''' and exposes them read-only through IContactTypeAddon.
''' </summary>
Public MustInherit Class ContactTypeAddonBase
    Implements IContactTypeAddon

    Public Sub New(ID As Integer, Name As String, RentManagerKey As String)
        _ID = ID
        _Name = Name
        _RentManagerKey = RentManagerKey
    End Sub
    Public ReadOnly Property ID As Integer Implements IContactTypeAddon.ID
    Public ReadOnly Property Name As String Implements IContactTypeAddon.Name
    Public ReadOnly Property RentManagerKey As String Implements IContactTypeAddon.RentManagerKey

End Class
