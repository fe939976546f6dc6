Public Class EmailsTests

    ' Job 34: an e-mail sent over SMTP to the server its settings name, here a fake one on 127.0.0.1 without SSL;
    ' without a To address the message is refused before anything is sent.
    <Fact>
    Public Sub EmailIsSentOverSmtp()
        Using server = netDumbster.smtp.Configuration.Configure().WithAddress(Net.IPAddress.Loopback).WithRandomPort().Build()
            Dim email As New Emails With {.ToAddresses = "ann@example.test,bob@example.test", .FromAddress = "office@example.test",
                                          .Subject = "Your statement", .BodyText = "<p>Attached.</p>", .IsHTML = True,
                                          .SMTPHost = "127.0.0.1", .SMTPPort = server.Configuration.Port, .SMTPEnableSsl = False}

            Assert.Equal(0, email.SendSMTPEmail())
            email.ToAddresses = Nothing
            Assert.Throws(Of ArgumentNullException)(Function() email.SendSMTPEmail())

            Dim received = Assert.Single(server.ReceivedEmail)
            Assert.Equal({"ann@example.test", "bob@example.test"}, received.ToAddresses.Select(Function(a) a.Address))
            Assert.Equal("Your statement", received.Subject)
            Assert.Contains("Content-Type: text/html", received.Data)
            Assert.Equal("<p>Attached.</p>", Assert.Single(received.MessageParts).BodyData)
        End Using
    End Sub
End Class
