''' <summary>
''' Plain data holder for one phone number with its flags, linked to an owning record through
''' ParentID and ParentType. It contains no logic of its own.
''' </summary>
Public Class PhoneNumber
#Region "Properties"
    Public Property PhoneNumberID As Integer
    Public Property PhoneNumberTypeID As Integer
    Public Property PhoneNumber As String
    Public Property Extension As String
    Public Property StrippedPhoneNumber As String
    Public Property IsPrimary As Boolean
    Public Property IsTextReady As Boolean
    Public Property IsOptOut As Boolean

    Public Property ParentID As Integer
    Public Property ParentType As String
#End Region

End Class
