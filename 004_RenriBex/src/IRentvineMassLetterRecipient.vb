''' <summary>
''' Describes one recipient of a mass letter as a flat record. It adds the letter and template
''' identifiers, mailing address fields and optional contact, lease, portfolio, property and unit
''' links to the inherited return-address contract. Those links are nullable, so any of them may be
''' absent for a recipient.
''' </summary>
Public Interface IRentvineMassLetterRecipient
    Inherits IRecipientWithReturnAddress
    Property BulkLetterID As Integer
    Property BulkLetterTitle As String
    Property ObjectTypeID As Integer
    Property ObjectType As String
    Property TemplateObjectTypeID As Integer
    Property ContactID As Integer?
    Property LeaseID As Integer?
    Property Name As String

    Property PortfolioID As Integer?
    Property PortfolioName As String
    Property CountryID As String
    Property Address As String
    Property Address2 As String
    Property StateID As String
    Property PostalCode As String

    Property PropertyID As Integer?
    Property [Property] As String
    Property PropertyName As String

    Property UnitID As Integer?
    Property Unit As String
    Property UnitName As String

    Property LetterID As Integer

End Interface
