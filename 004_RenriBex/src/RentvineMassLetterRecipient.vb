' Holds one recipient row of a bulk letter: letter, object type, contact, lease, portfolio,
' address, property and unit fields. Street, State and Zip map onto Address, StateID and
' PostalCode, and Property, Unit and the private City1 expose the property, unit and city names to
' the interfaces. PropertyID and UnitID store -1 for a missing or zero ID. First and last name are
' derived from the single Name field. Names joining several people are kept whole.
Imports Alvinex.Core.Models.SendMail

Public Class RentvineMassLetterRecipient
    Inherits RecipientBase
    Implements IRentvineMassLetterRecipient

    Public Property BulkLetterID As Integer Implements IRentvineMassLetterRecipient.BulkLetterID
    Public Property BulkLetterTitle As String Implements IRentvineMassLetterRecipient.BulkLetterTitle
    Public Property ObjectTypeID As Integer Implements IRentvineMassLetterRecipient.ObjectTypeID
    Public Property ObjectType As String Implements IRentvineMassLetterRecipient.ObjectType
    Public Property TemplateObjectTypeID As Integer Implements IRentvineMassLetterRecipient.TemplateObjectTypeID
    Public Property ContactID As System.Nullable(Of Integer) Implements IRentvineMassLetterRecipient.ContactID
    Public Property LeaseID As System.Nullable(Of Integer) Implements IRentvineMassLetterRecipient.LeaseID
    Public Property Name As String Implements IRentvineMassLetterRecipient.Name
    Public Property PortfolioID As System.Nullable(Of Integer) Implements IRentvineMassLetterRecipient.PortfolioID
    Public Property PortfolioName As String Implements IRentvineMassLetterRecipient.PortfolioName
    Public Property CountryID As String Implements IRentvineMassLetterRecipient.CountryID
    Public Property Address As String Implements IRentvineMassLetterRecipient.Address
    Public Property Address2 As String Implements IRentvineMassLetterRecipient.Address2
    Public Property City As String
    Public Property StateID As String Implements IRentvineMassLetterRecipient.StateID
    Public Property PostalCode As String Implements IRentvineMassLetterRecipient.PostalCode
    Public Property PropertyName As String Implements IRentvineMassLetterRecipient.PropertyName
    Public Property UnitName As String Implements IRentvineMassLetterRecipient.UnitName
    Public Property LetterID As Integer Implements IRentvineMassLetterRecipient.LetterID
    Public Property ReturnAddress As ReturnAddress Implements IRentvineMassLetterRecipient.ReturnAddress

    ''' <summary>
    ''' Alias for Address, the first address line.
    ''' </summary>
    Public Overrides Property Street As String Implements IMailRecipient.Street
        Get
            Return Address
        End Get
        Set(value As String)
            Address = value
        End Set
    End Property

    ''' <summary>
    ''' Alias for StateID, so the generic State carries the state code.
    ''' </summary>
    Public Overrides Property State As String Implements IMailRecipient.State
        Get
            Return StateID
        End Get
        Set(value As String)
            StateID = value
        End Set
    End Property

    ''' <summary>
    ''' Alias for PostalCode.
    ''' </summary>
    Public Overrides Property Zip As String Implements IMailRecipient.Zip
        Get
            Return PostalCode
        End Get
        Set(value As String)
            PostalCode = value
        End Set
    End Property

#Region "IMailRecipient and IRecipientWithAddress"

    ''' <summary>
    ''' Starts at 0, so PropertyID reads 0, not -1, until it has been set once.
    ''' </summary>
    Private _propertyID As Integer
    ''' <summary>
    ''' Setting Nothing or 0 stores -1, and any other value is stored as given, so 0 gives -1 and 15
    ''' gives 15. The getter never returns Nothing.
    ''' </summary>
    Public Property PropertyID As System.Nullable(Of Integer) Implements IRentvineMassLetterRecipient.PropertyID
        Get
            Return _propertyID
        End Get
        Set(value As System.Nullable(Of Integer))
            ' Or evaluates both sides. When value is Nothing, the comparison with 0 is Nothing,
            ' and Nothing Or True is True, so the branch is taken.
            If value = 0 Or value Is Nothing Then
                _propertyID = -1
            Else
                _propertyID = value
            End If

        End Set
    End Property

    ''' <summary>
    ''' Alias for PropertyName.
    ''' </summary>
    Public Property [Property] As String Implements IRentvineMassLetterRecipient.Property
        Get
            Return PropertyName
        End Get
        Set(value As String)
            PropertyName = value
        End Set
    End Property

    Private _unitID As Integer
    ''' <summary>
    ''' Same rule as PropertyID: Nothing or 0 stores -1, and the field reads 0 until first set.
    ''' </summary>
    Public Property UnitID As System.Nullable(Of Integer) Implements IRentvineMassLetterRecipient.UnitID
        Get
            Return _unitID
        End Get
        Set(value As System.Nullable(Of Integer))
            If value = 0 Or value Is Nothing Then
                _unitID = -1
            Else
                _unitID = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Alias for UnitName.
    ''' </summary>
    Public Property Unit As String Implements IRentvineMassLetterRecipient.Unit
        Get
            Return UnitName
        End Get
        Set(value As String)
            UnitName = value
        End Set
    End Property

    ''' <summary>
    ''' Implements the address interface's City through a private member, so callers using the
    ''' interface reach the public City property.
    ''' </summary>
    Private Property City1 As String Implements IRecipientWithAddress.City
        Get
            Return City
        End Get
        Set(value As String)
            City = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' A Name containing a comma or "&amp;" is returned whole, for example "Smith, John" or "John
    ''' &amp; Jane Doe". Otherwise every word but the last is used, so "Mary Ann Lee" gives "Mary
    ''' Ann". Or evaluates both Contains calls, and a null Name throws.
    ''' </summary>
    Public Overrides Property FirstName As String Implements IMailRecipient.FirstName
        Get
            If Name.Contains(",") Or Name.Contains("&") Then
                Return Name
            End If

            Dim splitNames = Name.Split(" ", StringSplitOptions.None)
            If splitNames.Length > 1 Then
                Return String.Join(" ", splitNames.Take(splitNames.Length - 1))
            Else
                Return Name
            End If
        End Get
        Set(value As String)
            ' Writing the name parts is not supported, because they are always derived from Name.
            Throw New NotImplementedException()
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string whenever FirstName returns the whole Name, so a combined name is
    ''' never split. Otherwise it returns the last word, or empty for a single word.
    ''' </summary>
    Public Overrides Property LastName As String Implements IMailRecipient.LastName
        Get
            If Name.Contains(",") Or Name.Contains("&") Then
                Return String.Empty
            End If

            Dim splitNames = Name.Split(" ", StringSplitOptions.None)
            If splitNames.Length > 1 Then
                Return splitNames.Last
            Else
                Return String.Empty
            End If
        End Get
        Set(value As String)
            Throw New NotImplementedException()
        End Set
    End Property
    ''' <summary>
    ''' Returns Name unchanged rather than rebuilding it from the parts, so combined names keep
    ''' their original form.
    ''' </summary>
    Public Overrides ReadOnly Property FullNameWithComma As String
        Get
            Return Name
        End Get
    End Property
    ''' <summary>
    ''' Also returns Name unchanged, so both full-name forms are identical for these recipients.
    ''' </summary>
    Public Overrides ReadOnly Property FullNameWithSpace As String
        Get
            Return Name
        End Get
    End Property

End Class
