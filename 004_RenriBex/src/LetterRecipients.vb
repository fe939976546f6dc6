' Represents one letter recipient, with a tenant mailing address and an optional return address.
' The constructors split raw multi-line address strings into a first street line and the remaining
' lines. Identity is based only on RecipientID: equality, hashing and sort order ignore names and
' addresses. This lets recipients be deduplicated in sets and dictionaries and sorted
' consistently.
Imports System.Text
Imports iText.IO.Image
Imports iText.Kernel.Font
Imports iText.Kernel.Pdf
Imports iText.Layout.Element
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json


Public Class LetterRecipients
    Implements IComparable(Of LetterRecipients)

    Public Property RecipientID As Guid

    ' The LetterRecipient ID assigned to this letter
    Public Property LetterRecipientID As Integer

    ' Additional info that we need to track for the recipient 
    Public Property RecipientInfo As New LetterRecipientInfo

    ' Tenant contact information
    Public Property FirstName As String
    Public Property LastName As String
    Public Property City As String
    Public Property State As String
    Public Property ZIP As String

    Public Property Street1 As String = String.Empty
    Public Property Street2 As String = String.Empty
    Public Property Street3 As String = String.Empty

    Public Property ReturnName As String
    Public Property ReturnCity As String
    Public Property ReturnState As String
    Public Property ReturnZIP As String
    Public Property ReturnStreet1 As String = String.Empty
    Public Property ReturnStreet2 As String = String.Empty

    ' Content that will be on the page
    Public Property PageNum As Integer


    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only the mailing street lines are filled here. The return address fields and Street3 keep
    ''' their defaults.
    ''' </summary>
    Public Sub New(Address As String)
        Me.New()
        SplitMailingAddress(Address)  ' Split the recipient address into Street1 and Street2
    End Sub

    Public Sub New(Address As String, ReturnAddress As String)
        Me.New()
        SplitMailingAddress(Address)  ' Split the recipient address into Street1 and Street2
        SplitReturnAddress(ReturnAddress)   ' Split the return address into Street1 and Street2
    End Sub

    ''' <summary>
    ''' With RemoveEmptyEntries, a CRLF pair produces no blank piece, and blank lines between
    ''' address lines are dropped.
    ''' </summary>
    Private Shared ReadOnly _splitter As Char() = {System.Convert.ToChar(13), System.Convert.ToChar(10)}

    Private Sub SplitMailingAddress(address As String)
        Dim parts = SplitAddress(address)

        Street1 = parts.Item1
        Street2 = parts.Item2
    End Sub


    Private Sub SplitReturnAddress(address As String)
        Dim parts = SplitAddress(address)

        ReturnStreet1 = parts.Item1
        ReturnStreet2 = parts.Item2
    End Sub


    ' Utility function to split an address string into two parts
    Private Function SplitAddress(address As String) As (firstLine As String, remainingLines As String)
        ' For "12 Main St" CRLF "Apt 4" CRLF "Rear", the result is "12 Main St" and "Apt 4"
        ' followed by Environment.NewLine and "Rear". A null or empty address returns two empty
        ' strings.
        Dim firstLine = String.Empty
        Dim remainingLines = String.Empty

        If Not String.IsNullOrEmpty(address) Then
            Dim value As String() = address.Split(_splitter, StringSplitOptions.RemoveEmptyEntries)

            ' First requires a non-empty array, so any non-empty address must contain at least one
            ' character other than CR or LF.
            firstLine = value.First()
            If value.Length > 1 Then
                remainingLines = String.Join(Environment.NewLine, value.Skip(1))
            End If
        End If

        Return (firstLine, remainingLines)
    End Function


    ''' <summary>
    ''' JsonIgnore keeps these derived names out of serialized output, since they are computed from
    ''' FirstName and LastName.
    ''' </summary>
    <JsonIgnore>
    Public Overridable ReadOnly Property FullNameWithComma As String
        Get
            Return FullNameFormatter.FullNameWithComma(FirstName, LastName)
        End Get
    End Property

    <JsonIgnore>
    Public Overridable ReadOnly Property FullNameWithSpace As String
        Get
            Return FullNameFormatter.FullNameWithSpace(FirstName, LastName)
        End Get
    End Property


    Public Overrides Function Equals(obj As Object) As Boolean
        Return Equals(TryCast(obj, LetterRecipients))
    End Function

    ''' <summary>
    ''' TryCast turns objects of any other type into Nothing, so they compare unequal.
    ''' </summary>
    Public Overloads Function Equals(other As LetterRecipients) As Boolean
        Return other IsNot Nothing AndAlso
               RecipientID = other.RecipientID
    End Function

    ''' <summary>
    ''' The hash uses the same single field as Equals, so equal recipients always hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return RecipientID.GetHashCode()
    End Function

    Public Function CompareTo(other As LetterRecipients) As Integer Implements IComparable(Of LetterRecipients).CompareTo
        ' A Nothing argument sorts before every instance.
        If ReferenceEquals(other, Nothing) Then
            Return 1
        End If

        Return Me.RecipientID.CompareTo(other.RecipientID)
    End Function
End Class
