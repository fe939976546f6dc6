''' <summary>
''' Mail recipient that also carries property and unit identifiers and names.
''' </summary>
Public Interface IBillableWithGroupingRecipient
    Inherits IMailRecipient

    Property PropertyID As Integer
    Property [Property] As String

    Property UnitID As Integer
    Property Unit As String

End Interface
