' Holds one resident's mailing record from a batch: batch, document, community, site and address
' fields, plus a return address. It maps these fields onto the generic mail-recipient and grouping
' interfaces. First and last name are derived from ResidentName on each read. Property, PropertyID
' and Unit read and write Community, CommunityId and SiteName, and UnitID reads SiteName as a
' number. After deserialization a callback reapplies those mappings, and Street is an alias of
' Street1 that JSON skips.
Imports System.Runtime.Serialization
Imports Alvinex.Core.Models.SendMail
Imports Newtonsoft.Json

Public Class ManageAmericaRecipient
    Inherits RecipientBase
    Implements IManageAmericaRecipient

    Public Property BatchId As Integer Implements IManageAmericaRecipient.BatchId
    Public Property BatchName As String Implements IManageAmericaRecipient.BatchName

    Public Property ResidentName As String Implements IManageAmericaRecipient.ResidentName
    Public Property DocumentId As Integer Implements IManageAmericaRecipient.DocumentId
    Public Property CommunityId As Integer Implements IManageAmericaRecipient.CommunityId
    Public Property Community As String Implements IManageAmericaRecipient.Community
    Public Property SiteName As String Implements IManageAmericaRecipient.SiteName
    Public Property Street1 As String Implements IManageAmericaRecipient.Street1
    Public Property Street2 As String Implements IManageAmericaRecipient.Street2
    Public Property City As String Implements IManageAmericaRecipient.City
    Public Overrides Property State As String Implements IManageAmericaRecipient.State
    Public Overrides Property Zip As String Implements IManageAmericaRecipient.Zip
    Public Property ReturnAddress As ReturnAddress Implements IManageAmericaRecipient.ReturnAddress

    ''' <summary>
    ''' Uses every space-separated word except the last, so "Mary Ann Lee" gives "Mary Ann" and a
    ''' single word such as "Lee" comes back unchanged. Splitting keeps empty entries, so "Lee "
    ''' splits into "Lee" and "" and yields "Lee". A null ResidentName throws on Split. The setter
    ''' discards the value because the name is always derived.
    ''' </summary>
    Public Overrides Property FirstName As String Implements IMailRecipient.FirstName
        Get
            Dim splitNames = ResidentName.Split(" ", StringSplitOptions.None)
            If splitNames.Length > 1 Then
                Return String.Join(" ", splitNames.Take(splitNames.Length - 1))
            Else
                Return ResidentName
            End If
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Takes the last space-separated word, so "Mary Ann Lee" gives "Lee". A single word gives an
    ''' empty string, as does a trailing space, whose last entry is "". The setter discards the
    ''' value.
    ''' </summary>
    Public Overrides Property LastName As String Implements IMailRecipient.LastName
        Get
            Dim splitNames = ResidentName.Split(" ", StringSplitOptions.None)
            If splitNames.Length > 1 Then
                Return splitNames.Last
            Else
                Return String.Empty
            End If
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' Alias for Community, so grouping code sees the community as the property.
    ''' </summary>
    Public Property [Property] As String Implements IBillableWithGroupingRecipient.Property
        Get
            Return Community
        End Get
        Set(value As String)
            Community = value
        End Set
    End Property

    ''' <summary>
    ''' Alias for CommunityId; writing it changes CommunityId directly.
    ''' </summary>
    Public Property PropertyID As Integer Implements IBillableWithGroupingRecipient.PropertyID
        Get
            Return CommunityId
        End Get
        Set(value As Integer)
            CommunityId = value
        End Set
    End Property

    ''' <summary>
    ''' Alias for SiteName; the site is treated as the unit.
    ''' </summary>
    Public Property Unit As String Implements IBillableWithGroupingRecipient.Unit
        Get
            Return SiteName
        End Get
        Set(value As String)
            SiteName = value
        End Set
    End Property

    ''' <summary>
    ''' Parses SiteName as a whole number, so "12" gives 12 and "12A" or an empty site gives -1.
    ''' Setting it replaces SiteName with the number's text.
    ''' </summary>
    Public Property UnitID As Integer Implements IBillableWithGroupingRecipient.UnitID
        Get
            Dim parsedValue As Integer
            If Integer.TryParse(SiteName, parsedValue) Then
                Return parsedValue
            Else
                Return -1
            End If
        End Get
        Set(value As Integer)
            SiteName = value.ToString()
        End Set
    End Property

    ''' <summary>
    ''' Called by the serializer once all fields are filled, so the alias properties pass through
    ''' the values just read into their backing fields.
    ''' </summary>
    <OnDeserialized()>
    Private Sub OnDeserialized(context As StreamingContext)
        Me.Property = Community
        PropertyID = CommunityId
        Unit = SiteName
        Dim parsedValue As Integer
        If Integer.TryParse(SiteName, parsedValue) Then
            Unit = parsedValue
        Else
            Unit = -1
        End If
    End Sub

    ''' <summary>
    ''' Excluded from JSON so the address line is serialized only once, under Street1; reads and
    ''' writes go to Street1.
    ''' </summary>
    <JsonIgnore()> Public Overrides Property Street As String Implements IMailRecipient.Street
        Get
            Return Street1
        End Get
        Set(value As String)
            Street1 = value
        End Set
    End Property
End Class
