''' <summary>
''' Base record for a letter recipient, holding a name, a city, state and ZIP, mailing street lines
''' and return street lines. The address constructors run the parameterless one first, then split
''' multi-line text so the first line fills Street1 or ReturnStreet1 and the rest fills Street2 or
''' ReturnStreet2. Equality, hashing and ordering all rest on RecipientID alone.
''' </summary>
Public MustInherit Class LetterRecipientBase
    Implements IComparable(Of LetterRecipientBase)

    ''' <summary>
    ''' Carriage return and line feed are split on separately, and empty entries are dropped, so
    ''' "A\r\nB", "A\nB" and "A\r\n\r\nB" all give the two lines "A" and "B".
    ''' </summary>
    Private Shared ReadOnly _splitter As Char() = {Convert.ToChar(13), Convert.ToChar(10)}

#Region "Constructor"
    Public Sub New()
        Street1 = String.Empty
        Street2 = String.Empty
        Street3 = String.Empty
        ReturnStreet1 = String.Empty
        ReturnStreet2 = String.Empty
    End Sub

    Public Sub New(ByVal Address As String)
        ' Runs first so Street3 and any unsplit part stay empty strings rather than Nothing; city,
        ' state and ZIP are never parsed from the text.
        MyClass.New()
        SplitMailingAddress(Address)
    End Sub

    Public Sub New(ByVal Address As String, ByVal ReturnAddress As String)
        MyClass.New()
        SplitMailingAddress(Address)
        SplitReturnAddress(ReturnAddress)
    End Sub
#End Region

    Public Property RecipientID As Guid
    Public Property LetterRecipientID As Integer
    Public Property FirstName As String
    Public Property LastName As String
    Public Property City As String
    Public Property State As String
    Public Property ZIP As String
    Public Property Street1 As String
    Public Property Street2 As String
    Public Property Street3 As String
    Public Property ReturnName As String
    Public Property ReturnCity As String
    Public Property ReturnState As String
    Public Property ReturnZIP As String
    Public Property ReturnStreet1 As String
    Public Property ReturnStreet2 As String

    Private Sub SplitMailingAddress(ByVal address As String)
        Dim tuple = SplitAddress(address)
        Street1 = tuple.Item1
        Street2 = tuple.Item2
    End Sub

    Private Sub SplitReturnAddress(ByVal address As String)
        Dim tuple = SplitAddress(address)
        ReturnStreet1 = tuple.Item1
        ReturnStreet2 = tuple.Item2
    End Sub

    Private Function SplitAddress(ByVal address As String) As (String, String)
        Dim result1 As String = String.Empty
        Dim result2 As String = String.Empty
        ' A null or empty address leaves both parts as String.Empty, so the target street
        ' properties are still set to empty strings.
        If (Not String.IsNullOrEmpty(address)) Then
            Dim mailingList As String() = address.Split(_splitter, StringSplitOptions.RemoveEmptyEntries)
            result1 = mailingList.First()
            If (mailingList.Length > 1) Then
                ' For "1 Main St\r\nApt 2\r\nRear", result1 is "1 Main St" and result2 is "Apt 2"
                ' and "Rear" rejoined with Environment.NewLine.
                result2 = String.Join(Environment.NewLine, mailingList.Skip(1))
            End If
        End If

        Return (result1, result2)
    End Function

    <Newtonsoft.Json.JsonIgnore>
    Public Overridable ReadOnly Property FullNameWithComma As String
        Get
            Return FullNameFormatter.FullNameWithComma(FirstName, LastName)
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore>
    Public Overridable ReadOnly Property FullNameWithSpace As String
        Get
            Return FullNameFormatter.FullNameWithSpace(FirstName, LastName)
        End Get
    End Property

    ''' <summary>
    ''' A non-recipient object casts to Nothing and so compares unequal; recipients of different
    ''' subclasses with the same RecipientID compare equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, LetterRecipientBase))
    End Function

    Public Overloads Function Equals(other As LetterRecipientBase) As Boolean
        Return Not other Is Nothing AndAlso RecipientID = other.RecipientID
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return RecipientID.GetHashCode()
    End Function

    Public Function CompareTo(other As LetterRecipientBase) As Integer Implements IComparable(Of LetterRecipientBase).CompareTo
        ' A null other sorts before this instance; otherwise the Guid comparison decides the
        ' order.
        If Object.ReferenceEquals(other, Nothing) Then Return 1
        Return RecipientID.CompareTo(other.RecipientID)
    End Function

End Class
