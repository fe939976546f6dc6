''' <summary>
''' Maps a mail source to a gateway object for the matching record type and caches it. Repeated
''' GetGateway calls with the same source on one factory return the same instance. Gateways are
''' created lazily on first request. A source outside the six handled values raises
''' ArgumentOutOfRangeException from CreateGateway, before anything is stored, so nothing is cached
''' for it.
''' </summary>
Public Class MailStatusRentManagerAttachmentGatewayFactory
    Private ReadOnly _instances As New Dictionary(Of SendMail.SendMailSource, Object)
    Public Function GetGateway(source As SendMail.SendMailSource) As Object
        If Not _instances.ContainsKey(source) Then
            Dim gatewayInstance = CreateGateway(source)
            _instances(source) = gatewayInstance
        End If
        Return _instances(source)
    End Function

    Private Function CreateGateway(source As SendMail.SendMailSource) As Object
        Select Case source
            Case SendMail.SendMailSource.RentManagerProspect
                Return New Prospects()
            Case SendMail.SendMailSource.RentManagerTenant
                Return New Tenants()
            Case SendMail.SendMailSource.RentManagerEviction
                Return New Evictions()
            Case SendMail.SendMailSource.RentManagerViolation
                Return New Violations()
            Case SendMail.SendMailSource.RentManagerOwner
                Return New Owners()
            Case SendMail.SendMailSource.RentManagerVendor
                Return New Vendor()
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(source), $"No gateway defined for source {source}")
        End Select
    End Function

End Class
