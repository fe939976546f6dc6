''' <summary>
''' Recipient with a return address and property/unit grouping, adding batch, resident, document,
''' community and site details and two street lines.
''' </summary>
Public Interface IManageAmericaRecipient
    Inherits IRecipientWithReturnAddress, IBillableWithGroupingRecipient

    Property BatchId As Integer
    Property BatchName As String

    Property ResidentName As String
    Property DocumentId As Integer

    Property CommunityId As Integer
    Property Community As String
    Property SiteName As String

    Property Street1 As String
    Property Street2 As String

End Interface
