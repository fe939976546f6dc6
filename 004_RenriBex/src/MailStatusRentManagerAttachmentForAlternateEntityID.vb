' Sends one attachment request per recipient, as IsSourceSingleAttachment returns True. Uses the
' recipient's AlternateEntityID as the parent ID instead of parsing ExternalRecipientID, so each
' recipient needs AlternateEntityID to have a value.
Imports Alvinex.Core.BlobStorage
Public MustInherit Class MailStatusRentManagerAttachmentForAlternateEntityID(Of T As IMailStatusResult)
    Inherits MailStatusRentManagerAttachmentBase(Of T)
    Sub New(blobService As IBlobService, rentManagerRestURL As String, rentManagerApiToken As String)
        MyBase.New(blobService, rentManagerRestURL, rentManagerApiToken)
    End Sub

    Protected Overrides ReadOnly Property IsSourceSingleAttachment As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function GetParentId(recipientResult As T) As Integer
        Return recipientResult.AlternateEntityID.Value
    End Function

End Class
