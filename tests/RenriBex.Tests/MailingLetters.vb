''' <summary>
''' The letters, recipients and mail-house options the sending and billing tests mail with (the hosts
''' and their settings are in MailingHosts).
''' </summary>
Friend Module MailingLetters

    ''' <summary>A Letter-size PDF of the given number of pages, written to a temporary file.</summary>
    Friend Function LetterPdf(pages As Integer) As String
        Dim path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), $"mailing-{Guid.NewGuid():N}.pdf")
        System.IO.File.WriteAllBytes(path, MakePdf(pages))
        Return path
    End Function

    ''' <summary>The mail-house options of a plain first-class letter, as the look-up lists name them.</summary>
    Friend Function LetterRequest() As SendMailRequestBase
        Return New SendMailRequestBase With {
            .DocumentClass = 1, .DocumentClassText = "Letter 8.5 x 11",
            .Layout = 1, .LayoutText = "Address on First Page",
            .ProductionTime = 1, .ProductionTimeText = "Next Day",
            .Envelope = 1, .EnvelopeText = "#10 Double Window",
            .Color = 1, .ColorText = "Black and White",
            .PaperType = 1, .PaperTypeText = "White 24#",
            .PrintOption = 2, .PrintOptionText = "Printing One side",
            .MailClass = 1, .MailClassText = "First Class",
            .PaymentTypeName = "Invoice"}
    End Function

    Friend Function Recipient(first As String, last As String, street As String, Optional zip As String = "97201") As LetterRecipients
        Return New LetterRecipients With {
            .RecipientID = Guid.NewGuid(), .FirstName = first, .LastName = last,
            .Street1 = street, .City = "Portland", .State = "OR", .ZIP = zip}
    End Function

End Module
