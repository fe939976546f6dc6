Imports Alvinex.Core
Imports Alvinex.Core.BlobStorage
Imports Alvinex.Core.Models.SendMail
Imports Alvinex.Core.Models.Utilities.PdfUtilities
Imports iText.Kernel.Pdf
Imports iText.Layout
Imports iText.Layout.Element
Imports iText.Layout.Properties
Imports Microsoft.Extensions.Logging
Imports Microsoft.Extensions.Logging.Abstractions
Imports Newtonsoft.Json
Imports System.IO
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Text
Imports System.Threading
Imports System.Xml

Public Class Mail

    ''' <summary>
    ''' Never Nothing after construction, because the constructor substitutes NullLogger.Instance;
    ''' this lets the catch blocks in the PDF generators log without a null check.
    ''' </summary>
    Private ReadOnly _logger As ILogger

    Public Sub New(Optional logger As ILogger = Nothing)
        _logger = If(logger, NullLogger.Instance)
    End Sub

    Public Const AffidavitFileNamePrefix As String = "Affidavit"
    Public Const CoMFileNamePrefix As String = "Confirmation"
    Public Const UspsTrackingFileNamePrefix As String = "USPS_Tracking"

    ''' <summary>
    ''' Applied last in both cost formulas of GetMailingCostEstimate: multiplying by 1.011 raises an
    ''' amount by 1.1%, so 12.00 becomes 12.132 before rounding to 12.13.
    ''' </summary>
    Public Const PaymentProcessingFee As Decimal = 1.011D

    ''' <summary>
    ''' Merges the letter for the first recipient only, downloads the resulting PDF, and takes size,
    ''' page count and resize or rotation needs from that one sample. It returns -4 when there are
    ''' no recipients and -1 when the merge or download fails. A part type other than FullLetter or
    ''' Statement throws NotSupportedException instead of returning a code. ReturnCode is not set on
    ''' the success path.
    ''' </summary>
    Public Function GetRentManagerLetterInfo(
                blobService As IBlobService,
                ConnectionString As String,
                RentManagerRestURL As String, APIToken As String,
                RentManagerLetterID As Integer, partType As Alvinex.Core.Models.MailFuze.LetterPartType,
                DocumentClassID As Integer, ResizePermitted As Boolean,
                RecipientList As List(Of LetterRecipients)) As MailCostModel

        Dim job As New C2MJob.job
        Dim letterInfo As New MailCostModel
        ' A Nothing RecipientList throws here; an empty one returns -4 without calling any
        ' service.
        If RecipientList.Count <= 0 Then
            letterInfo.ReturnCode = -4
            letterInfo.ErrorMessage = "Must have at least one recipient for the mailing."
            Return letterInfo
        Else
            ' Only RecipientList(0) is merged, and its letter represents every recipient's letter
            ' when the mailing is sized and priced.
            Dim sampleRecipientList As New List(Of LetterRecipients) From {RecipientList(0)}
            Dim mergedLetter As PFDataResponse
            ' Both branches ask for a PDF URL rather than the content itself, so the file must be
            ' fetched in a separate download step below.
            Select Case partType
                Case Alvinex.Core.Models.MailFuze.LetterPartType.FullLetter
                    mergedLetter = New Letters().GetMergedLetter(RentManagerRestURL, APIToken,
                                                                 sampleRecipientList, RentManagerLetterID,
                                                                 RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl)
                Case Alvinex.Core.Models.MailFuze.LetterPartType.Statement
                    mergedLetter = New Statements().GetStatementReports(RentManagerRestURL, APIToken,
                                                                        sampleRecipientList, RentManagerLetterID,
                                                                        RentManagerAPIHelper.GetOptionsReturnType.ReturnTypePDFUrl)
                Case Else
                    Throw New NotSupportedException($"The letter part type [{partType}] given to GetRentManagerLetterInfo is not supported.")
            End Select

            ' A merge failure maps to -1, and the merge call's ErrorMessage is passed through
            ' unchanged.
            If (mergedLetter.ReturnCode <> PFDataReturnCodes.Success) Then
                letterInfo.ReturnCode = -1
                letterInfo.ErrorMessage = mergedLetter.ErrorMessage
                Return letterInfo
            End If

            ' Removes every double-quote character, so a value returned as a quoted string literal
            ' becomes the bare path the download call expects.
            Dim downloadPath As String = Replace(mergedLetter.ReturnDataAsString, """", "")
            Using target As MemoryStream = New MemoryStream()
                ' Downloads the merged PDF into target with the same APIToken. Success is checked
                ' separately because a merge can succeed while the download fails.
                Dim letterResponse As PFDataResponse = New RentManagerAPIHelper().GetRentManagerFileAsMemoryStream(downloadPath, APIToken, target)
                If (letterResponse.ReturnCode = PFDataReturnCodes.Success) Then
                    ' reset stream to the first position so we can read it
                    target.Position = 0
                    ' Length is the full downloaded byte count and does not depend on the stream
                    ' position.
                    letterInfo.DocumentSizeInBytes = target.Length

                    Dim bytes = target.GetBuffer

                    ' The class's width and height are looked up before the PDF is opened, so the
                    ' tweak check below can compare the pages with them.
                    Dim documentClassDimensions = GetTargetDocumentDimensions(ConnectionString, DocumentClassID)

                    ' PdfReader reads target from its current position. The PdfDocument is
                    ' disposed before target, which keeps the reader's source open for as long as
                    ' it is used.
                    Using pdf As New PdfDocument(New PdfReader(target))
                        letterInfo.DocumentPageCount = pdf.GetNumberOfPages.ToString()
                        ' Runs while pdf is still open inside this Using block, because the
                        ' rescaling helper reads pages from it.
                        SetDocumentTweakNeeds(blobService, letterInfo, pdf, documentClassDimensions, ResizePermitted)
                    End Using
                Else
                    ' The merge reported success, but its output could not be fetched. Reusing -1
                    ' means the message is the only way to tell this case apart from a merge
                    ' failure.
                    letterInfo.ReturnCode = -1
                    letterInfo.ErrorMessage = $"The call to generate a sample letter was successful. However, it failed to download. This could indicate that the Rent Manager template has filtering that prevents the letter from generating. Rent Manager error information: {letterResponse.ErrorMessage}"
                    Return letterInfo
                End If
            End Using

            Return letterInfo
        End If
    End Function

    ''' <summary>
    ''' Hands the geometry check to PdfDocumentRescalingHelper, built with the class's target width
    ''' and height and the resize permission, then copies its two flags onto letterInfo. Both
    ''' callers invoke it inside the Using block that owns pDoc, so the document is still open when
    ''' GetTweaks reads it.
    ''' </summary>
    Private Sub SetDocumentTweakNeeds(ByRef blobService As IBlobService, ByRef letterInfo As MailCostModel, pDoc As PdfDocument, targetDocumentDimensions As DocumentClassDimensions, resizePermitted As Boolean)
        Dim documentNeedsRescalingHelper = New PdfDocumentRescalingHelper(blobService, targetDocumentDimensions.DocumentWidth, targetDocumentDimensions.DocumentHeight, resizePermitted)
        Dim tweaks = documentNeedsRescalingHelper.GetTweaks(pDoc)
        letterInfo.DocumentNeedsResize = tweaks.NeedsResize
        letterInfo.DocumentNeedsRotation = tweaks.NeedsRotation
    End Sub

    ''' <summary>
    ''' Prices a mailing from a page count that is already known. It requests one quote for the
    ''' whole recipient count, sums four cost fields from the XML reply, adds the margin once per
    ''' recipient and then applies PaymentProcessingFee. It returns -2 when the quote fails, -3 when
    ''' the document class is not found, the margin lookup's own code when that lookup fails, and 0
    ''' on success.
    ''' </summary>
    Public Function GetMailingCostEstimate(
        ConnectionString As String,
        C2MRestURL As String,
        C2MUserID As String, C2MPassword As String,
        DocumentPageCount As Integer,
        RecipientList As List(Of LetterRecipients),
        DocumentClassID As Integer, DocumentClass As String,
        Layout As String, ProductionTime As String,
        Envelope As String, Color As String, PaperType As String, PrintOption As String, MailClass As String,
        PaymentType As String,
        Optional IncludeEnclosure As Boolean = False, Optional EnclosureID As Integer = -1, Optional Enclosure As String = Nothing,
        Optional IncludeConfirmationOfMailing As Boolean = False) As MailCostModel

        Dim job As New C2MJob.job
        Dim letterInfo As New MailCostModel
        Dim letterGenerator As New Letters

        ' Joins the user ID and password as "user:password" and Base64-encodes the bytes, which is
        ' the form HTTP Basic credentials take. Encoding.Default is the platform's default
        ' encoding, so any non-ASCII characters are encoded according to the platform.
        Dim C2MAPIToken As String = Convert.ToBase64String(Encoding.Default.GetBytes(C2MUserID & ":" & C2MPassword))

        'SET THE TOTAL PAGE COUNT ON THE COST MODEL TO USE IN THE COST RATE ESTIMATE
        Dim totalMailingRecipientCount = RecipientList.Count
        ' The page count comes from the caller, as measured by GetRentManagerLetterInfo or
        ' GetFixedLetterInfo. It is stored first because the quote call reads it back from
        ' letterInfo.
        letterInfo.DocumentPageCount = DocumentPageCount
        ' The quote covers the whole mailing because the recipient count is passed in. The
        ' enclosure name is sent only when IncludeEnclosure is True, so a leftover Enclosure value
        ' is otherwise ignored.
        Dim costEstimate As PFDataResponse = job.GetCostEstimate(C2MRestURL, C2MAPIToken,
                                                                 DocumentClass, Layout,
                                                                 ProductionTime, Envelope,
                                                                 Color, PaperType, PrintOption, MailClass,
                                                                 totalMailingRecipientCount,
                                                                 0, 0, letterInfo.DocumentPageCount,
                                                                 PaymentType,
                                                                 IncludeEnclosure, If(IncludeEnclosure, Enclosure, Nothing))

        ' Success is judged by Click2MailStatus, the mailing service's own status, not by the
        ' general ReturnCode.
        If (costEstimate.Click2MailStatus <> C2M.DataResponse.ReturnCode.NoErrorsOccured) Then
            letterInfo.ReturnCode = -2
            letterInfo.ErrorMessage = costEstimate.ErrorMessage
            Return letterInfo
        End If

        Dim xmlDoc As New XmlDocument
        ' LoadXml throws XmlException on malformed XML; nothing in this method catches it, so the
        ' exception reaches the caller.
        xmlDoc.LoadXml(costEstimate.ReturnDataAsXML)
        'Calculate client cost to send a single recipient mailing
        Dim C2MSingleRecipientCost As Decimal
        ' Reads four values by fixed position: the second top-level node of the reply, then the
        ' last child of each of its children at indexes 2, 3, 4 and 5, each converted to Decimal
        ' and added. Any change in the order or nesting of the reply shifts these positions and
        ' gives a wrong sum or an exception.
        C2MSingleRecipientCost = Convert.ToDecimal(xmlDoc.ChildNodes.Item(1).ChildNodes.Item(2).LastChild.InnerXml) + Convert.ToDecimal(xmlDoc.ChildNodes.Item(1).ChildNodes.Item(3).LastChild.InnerXml) + Convert.ToDecimal(xmlDoc.ChildNodes.Item(1).ChildNodes.Item(4).LastChild.InnerXml) + Convert.ToDecimal(xmlDoc.ChildNodes.Item(1).ChildNodes.Item(5).LastChild.InnerXml)

        Dim clientDocumentClass = New C2MDocumentClass
        'GET CLIENT DOCUMENT CLASS INFORMATION FOR COSTS
        Dim clientDocumentClassInformation As DataTable = clientDocumentClass.GetDocumentClass(ConnectionString, DocumentClassID)
        ' The lookup by ID must return exactly one row; zero rows and several rows both return -3.
        If (clientDocumentClassInformation.Rows.Count <> 1) Then
            letterInfo.ReturnCode = -3
            letterInfo.ErrorMessage = "Could not get Document Class."
            Return letterInfo
        End If

        Dim AlvinexMargin As Decimal = 0


        ' Passes the class name found by ID, so GetAlvinexMargin looks the class up again by name.
        ' Both lookups have to resolve to the same row for the margin to match this class.
        Dim alvinexMarginResponse = GetAlvinexMargin(
            ConnectionString,
            clientDocumentClassInformation(0)("C2MDocumentClassName"),
            IncludeEnclosure, EnclosureID, IncludeConfirmationOfMailing)

        ' A failed margin lookup passes its own code, -3 for a missing class or enclosure, and its
        ' message straight through.
        If (alvinexMarginResponse.ReturnCode <> 0) Then
            letterInfo.ReturnCode = alvinexMarginResponse.ReturnCode
            letterInfo.ErrorMessage = alvinexMarginResponse.ErrorMessage
            Return letterInfo
        End If
        ' AlvinexMargin is a per-recipient amount. TotalCost multiplies it by the recipient
        ' count, while the provider sum above is added once. So that sum stands for the whole
        ' mailing, not for a single piece.
        AlvinexMargin = alvinexMarginResponse.TotalCost

        'Calculate total cost to complete mailing

        letterInfo.TotalCost = Math.Round((Math.Round(C2MSingleRecipientCost, 2) + (totalMailingRecipientCount * AlvinexMargin)) * PaymentProcessingFee, 2)
        ' The rounded provider sum is split evenly across recipients, each share is rounded to
        ' cents, then the margin is added and the fee applied. For example, with a provider sum of
        ' 10.00, 4 recipients and a margin of 0.50: total = round((10.00 + 4 × 0.50) × 1.011, 2) =
        ' round(12.132) = 12.13. Per recipient = round((round(10.00 / 4, 2) + 0.50) × 1.011, 2) =
        ' round(3.033) = 3.03, and 4 × 3.03 = 12.12, so the two figures can differ by cents.
        ' Math.Round without a mode uses banker's rounding. With zero recipients, this Decimal
        ' division throws DivideByZeroException.
        letterInfo.PerRecipientCost = Math.Round(((Math.Round((Math.Round(C2MSingleRecipientCost, 2) / totalMailingRecipientCount), 2) + AlvinexMargin) * PaymentProcessingFee), 2)
        ' This is the only path that sets ReturnCode to 0 and clears ErrorMessage explicitly.
        letterInfo.ReturnCode = 0
        letterInfo.ErrorMessage = String.Empty

        Return letterInfo

    End Function

    ''' <summary>
    ''' Create the invoice in Alvinex's Rent Manager account.
    ''' </summary>
    ''' <param name="CostCode">Should be the job name or something</param>
    ''' <param name="AlvinexPropertyID">This should be the Alvinex RM property ID that contains all utilities and C2M reimbursements</param>
    Public Function CreateClientInvoiceInAlvinexRentManager(
        ClientRentManagerAccountID As Integer,
        ByRef AlvinexInvoice As Invoice,
        DocumentClass As String, Layout As String, ProductionTime As String, Envelope As String, Color As String, PaperType As String, PrintOption As String, MailClass As String, Enclosure As String,
        IncludeConfirmationOfMailing As Boolean, CostCode As String,
        AlvinexRentManagerRestURL As String, AlvinexAPIToken As String,
        AlvinexPropertyID As Integer, Optional ReturnInvoiceAndBillDetails As Boolean = False, Optional logger As ILogger = Nothing) _
        As PFDataResponse

        ' The optional logger argument serves this call only; the instance's _logger is not used
        ' here. The method fills the invoice header, stamps every detail with the client account
        ' and posts the invoice. On success it copies the server's InvoiceID and details back into
        ' the ByRef invoice.
        logger = If(logger, NullLogger.Instance)

        ' "Eastern Standard Time" is the Windows time-zone ID. ConvertTimeFromUtc applies daylight
        ' saving, so the result is Eastern local time in summer as well as winter.
        Dim currentTimeEastern As DateTime = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time"))

        ' -1 marks an invoice that has not been created. It stays -1 if posting fails, because
        ' only the success branch below overwrites it.
        AlvinexInvoice.InvoiceID = -1
        AlvinexInvoice.AccountID = ClientRentManagerAccountID
        AlvinexInvoice.PropertyID = AlvinexPropertyID
        ' Invoice dates are the Eastern calendar date. The bill in
        ' CreateAlvinexBillInClientRentManager uses the server's DateTime.Today, so an invoice
        ' and bill created together near midnight can carry different dates.
        AlvinexInvoice.InvoiceDate = currentTimeEastern.Date
        AlvinexInvoice.DueDate = currentTimeEastern.Date
        AlvinexInvoice.TermID = -1
        ' The count comes from InvoiceDetails as the caller supplied them, before posting. For
        ' example, two details give "2 Mailings: " followed by the comma-separated options, while
        ' exactly one detail gives "1 Mailing: ". An empty or Nothing Enclosure drops its segment.
        ' A CostCode, when present, follows two line breaks.
        AlvinexInvoice.Comment = AlvinexInvoice.InvoiceDetails.Count.ToString & " Mailing" & If(AlvinexInvoice.InvoiceDetails.Count = 1, String.Empty, "s") & ": " & DocumentClass & ", " & Layout & ", " & ProductionTime & ", " & Envelope & ", " & Color & ", " & PaperType & ", " & PrintOption & ", " & MailClass & If(String.IsNullOrEmpty(Enclosure), "", ", " & Enclosure) & If(IncludeConfirmationOfMailing, ", Confirmation of Mailing", "") & If(String.IsNullOrEmpty(CostCode), "", Environment.NewLine & Environment.NewLine & "Cost Code: " & CostCode)

        ' Every detail line is charged to the same client account as the invoice header.
        For Each item In AlvinexInvoice.InvoiceDetails
            item.AccountID = ClientRentManagerAccountID
        Next

        Dim invoices As New List(Of Invoice) From {AlvinexInvoice}
        ' Posts a one-element list and passes ReturnInvoiceAndBillDetails and logger through.
        Dim createInvoiceResults = AlvinexInvoice.CreateInvoices(AlvinexRentManagerRestURL, AlvinexAPIToken, invoices, ReturnInvoiceAndBillDetails, logger)
        If (createInvoiceResults.ReturnCode = PFDataReturnCodes.Success) Then
            ' On success the reply is a JSON array, and element 0 corresponds to the single
            ' invoice sent. Its details replace the local list, so the caller's object then holds
            ' the server's detail records.
            Dim returnInvoice = JsonConvert.DeserializeObject(Of List(Of Invoice))(createInvoiceResults.ReturnDataAsJSON)
            AlvinexInvoice.InvoiceID = returnInvoice(0).InvoiceID
            AlvinexInvoice.InvoiceDetails = returnInvoice(0).InvoiceDetails
        End If

        ' The raw response is returned whether or not the call succeeded. Callers check ReturnCode
        ' and, on success, read AlvinexInvoice.InvoiceID.
        Return createInvoiceResults
    End Function

    ''' <summary>
    ''' Create the bill in the client's Rent Manager account.
    ''' </summary>
    Public Function CreateAlvinexBillInClientRentManager(
        RentManagerRestURL As String, APIToken As String,
        ByRef AlvinexBill As Bill,
        AlvinexVendorID As Integer, AccountType As String,
        BillPayMethod As String, DefaultBankOption As String, TermID As Integer, AlvinexInvoiceComment As String, AlvinexInvoiceId As String,
        Optional ReturnInvoiceAndBillDetails As Boolean = False, Optional logger As ILogger = Nothing) As PFDataResponse
        ' Fills the bill header from the arguments, dates it with the server's local
        ' DateTime.Today, posts it, and on success copies the server's ID and details back into
        ' the ByRef bill. ChargeClient pairs the two records this way: the invoice's Comment
        ' becomes the bill's Comment, and its InvoiceID becomes the bill's Reference.
        AlvinexBill.AccountID = AlvinexVendorID
        AlvinexBill.AccountType = AccountType
        AlvinexBill.Comment = AlvinexInvoiceComment
        AlvinexBill.DefaultBankOption = DefaultBankOption
        ' DueDate, PostDate and TransactionDate all take the server's local date, not the Eastern
        ' date used for the invoice.
        AlvinexBill.DueDate = DateTime.Today
        AlvinexBill.PostDate = DateTime.Today
        AlvinexBill.TransactionDate = DateTime.Today
        ' -1 marks a new bill; it stays -1 when creation fails, since only the success branch
        ' replaces it.
        AlvinexBill.ID = -1
        AlvinexBill.PayMethod = BillPayMethod
        ' When no invoice ID is given, for example because the invoice failed, Reference keeps
        ' whatever the caller set.
        If (Not String.IsNullOrEmpty(AlvinexInvoiceId)) Then
            AlvinexBill.Reference = AlvinexInvoiceId
        End If
        AlvinexBill.TermID = TermID
        ' Posts this single bill to the client's account and passes the detail-return flag and
        ' logger through.
        Dim createBillResults = AlvinexBill.Create(RentManagerRestURL, APIToken, True, ReturnInvoiceAndBillDetails, logger)

        If (createBillResults.ReturnCode = PFDataReturnCodes.Success) Then
            ' Create posts the one bill, so the reply is that bill; its ID and details replace
            ' the local ones.
            Dim returnBill = JsonConvert.DeserializeObject(Of Bill)(createBillResults.ReturnDataAsJSON)
            AlvinexBill.ID = returnBill.ID
            AlvinexBill.BillDetails = returnBill.BillDetails
        End If
        ' Returned whether or not creation succeeded; on success AlvinexBill.ID holds the server's
        ' ID.
        Return createBillResults
    End Function

    ''' <summary>
    ''' Obsolete with True makes any call to ChargeClient a compile error. The method runs the
    ''' invoice step and then, optionally, the bill step in one call and returns both responses as a
    ''' tuple.
    ''' </summary>
    <Obsolete("Use individual calls to create the invoice and bills", True)>
    Public Function ChargeClient(
        ClientRentManagerAccountID As Integer,
        RentManagerRestURL As String, APIToken As String,
        ByRef AlvinexBill As Bill, ByRef AlvinexInvoice As Invoice,
        AlvinexVendorID As Integer, AccountType As String,
        DocumentClass As String, Layout As String, ProductionTime As String, Envelope As String, Color As String, PaperType As String, PrintOption As String, MailClass As String, Enclosure As String,
        IncludeConfirmationOfMailing As Boolean,
        BillPayMethod As String, DefaultBankOption As String, TermID As Integer,
        AlvinexRentManagerRestURL As String, AlvinexAPIToken As String,
        AlvinexPropertyID As Integer,
        MailFuzeCreateBillMailingFee As Boolean, Optional ReturnInvoiceAndBillDetails As Boolean = False, Optional logger As ILogger = Nothing) As (PFDataResponse, PFDataResponse)

        ' Only the passed logger is used; it falls back to NullLogger.Instance when omitted.
        logger = If(logger, NullLogger.Instance)

        Dim billDate As DateTime = DateTime.Now
        'Create Client Invoice in Alvinex RM account for this mailing
        AlvinexInvoice.InvoiceID = -1
        AlvinexInvoice.AccountID = ClientRentManagerAccountID
        AlvinexInvoice.PropertyID = AlvinexPropertyID
        ' Dates here come from the server's local DateTime.Today, unlike the Eastern date in
        ' CreateClientInvoiceInAlvinexRentManager.
        AlvinexInvoice.InvoiceDate = DateTime.Today
        AlvinexInvoice.DueDate = DateTime.Today
        AlvinexInvoice.TermID = -1
        ' The mailing count here comes from BillDetails, whereas
        ' CreateClientInvoiceInAlvinexRentManager counts InvoiceDetails.
        AlvinexInvoice.Comment = AlvinexBill.BillDetails.Count.ToString & " Mailing" & If(AlvinexBill.BillDetails.Count = 1, String.Empty, "s") & ": " & DocumentClass & ", " & Layout & ", " & ProductionTime & ", " & Envelope & ", " & Color & ", " & PaperType & ", " & PrintOption & ", " & MailClass & If(String.IsNullOrEmpty(Enclosure), "", ", " & Enclosure) & If(IncludeConfirmationOfMailing, ", Confirmation of Mailing", "")

        For Each item In AlvinexInvoice.InvoiceDetails
            item.AccountID = ClientRentManagerAccountID
        Next

        ' Same posting and copy-back as the separate invoice method: a one-element list goes out,
        ' and element 0 of the reply comes back.
        Dim invoices As New List(Of Invoice) From {AlvinexInvoice}
        Dim createInvoiceResults = AlvinexInvoice.CreateInvoices(AlvinexRentManagerRestURL, AlvinexAPIToken, invoices, ReturnInvoiceAndBillDetails, logger)
        If (createInvoiceResults.ReturnCode = PFDataReturnCodes.Success) Then
            Dim returnInvoice = JsonConvert.DeserializeObject(Of List(Of Invoice))(createInvoiceResults.ReturnDataAsJSON)
            AlvinexInvoice.InvoiceID = returnInvoice(0).InvoiceID
            AlvinexInvoice.InvoiceDetails = returnInvoice(0).InvoiceDetails
        End If

        Dim createBillResults As PFDataResponse = Nothing
        ' When MailFuzeCreateBillMailingFee is False, no bill is created and the second tuple item
        ' stays Nothing, so callers must null-check it.
        If (MailFuzeCreateBillMailingFee) Then
            AlvinexBill.AccountID = AlvinexVendorID
            AlvinexBill.AccountType = AccountType
            ' The bill reuses the invoice comment built above.
            AlvinexBill.Comment = AlvinexInvoice.Comment
            AlvinexBill.DefaultBankOption = DefaultBankOption
            AlvinexBill.DueDate = DateTime.Today
            AlvinexBill.PostDate = DateTime.Today
            AlvinexBill.TransactionDate = DateTime.Today
            AlvinexBill.ID = -1
            AlvinexBill.PayMethod = BillPayMethod
            ' Reference is set only when the invoice was created, so the bill points at a
            ' server-assigned InvoiceID rather than -1.
            If (createInvoiceResults.ReturnCode = PFDataReturnCodes.Success) Then
                AlvinexBill.Reference = AlvinexInvoice.InvoiceID.ToString
            End If
            AlvinexBill.TermID = TermID
            createBillResults = AlvinexBill.Create(RentManagerRestURL, APIToken, True, ReturnInvoiceAndBillDetails, logger)

            If (createBillResults.ReturnCode = PFDataReturnCodes.Success) Then
                ' The reply is read as a JSON array whose first element is this bill.
                Dim returnBill = JsonConvert.DeserializeObject(Of List(Of Bill))(createBillResults.ReturnDataAsJSON)
                AlvinexBill.ID = returnBill(0).ID
                AlvinexBill.BillDetails = returnBill(0).BillDetails
            End If
        End If

        Return (createInvoiceResults, createBillResults)
    End Function

    ''' <summary>
    ''' Maps each status to display text. The members without a Case are
    ''' CreateDocumentFailedBadDimensions, GetClientFailed and InitialStatus, and they fall to
    ''' "Unknown Mail Response Status". A new enum member needs a Case here to get its own text.
    ''' </summary>
    Public Function ConvertMailResponseStatusToString(Response As MailResponse.MailResponseStatus) As String
        Dim returnString As String = ""
        Select Case Response
            Case MailResponse.MailResponseStatus.Success
                returnString = "Success"
            Case MailResponse.MailResponseStatus.CreateJobSuccess
                returnString = "Submit Job Success"
            Case MailResponse.MailResponseStatus.SubmitJobFailed
                returnString = "Submit Job Failed"
            Case MailResponse.MailResponseStatus.SubmitJobFailedBadAddress
                returnString = "Submit Job Failed With Bad Address"
            Case MailResponse.MailResponseStatus.CreateJobFailed
                returnString = "Create Job Failed"
            Case MailResponse.MailResponseStatus.GetJobFailed
                returnString = "Get Job Failed"
            Case MailResponse.MailResponseStatus.GetJobCostFailed
                returnString = "Get Job Cost Failed"
            Case MailResponse.MailResponseStatus.CreateAddressListFailed
                returnString = "Create Address List Failed"
            Case MailResponse.MailResponseStatus.CreateDocumentFailed
                returnString = "Create Document Failed"
            Case MailResponse.MailResponseStatus.CreateLocalFileFailed
                returnString = "Create Local File Failed"
            Case MailResponse.MailResponseStatus.CreateAndTweakLocalFileFailed
                returnString = "Create Local File with Rotate or Scale Failed"
            Case MailResponse.MailResponseStatus.CreateOrDownloadToLocalFileFailed
                returnString = "Download or Create Local File Failed"
            Case MailResponse.MailResponseStatus.CreateLocalBatchFileFailed
                returnString = "Create Local Batch Merge File failed"
            Case MailResponse.MailResponseStatus.CreateBatchFailed
                returnString = "Create Batch Failed"
            Case MailResponse.MailResponseStatus.GenerateLetterFailed
                returnString = "Generate Letter Failed"
            Case MailResponse.MailResponseStatus.GetRecipientPropertyAddressesFailed
                returnString = "Get Recipient Property Addresses Failed"
            Case MailResponse.MailResponseStatus.GetRecipientPropertyAddressFailed
                returnString = "Get Recipient Property Address by Type Failed"
            Case MailResponse.MailResponseStatus.UnexpectedException
                returnString = "Unexpected Exception Occurred"
            Case Else
                returnString = "Unknown Mail Response Status"
        End Select
        Return returnString
    End Function

    ''' <summary>
    ''' Holds the outcome of one mailing: status, error text, provider and margin costs, service
    ''' IDs, and the bill and invoice detail lines tied to it.
    ''' </summary>
    Public Class MailResponse
        Public Sub New()
            ' Success is the enum's first member and so its zero value. Without this assignment, a
            ' new response would read as Success before any work had run.
            Status = MailResponseStatus.InitialStatus
        End Sub

        ''' <summary>
        ''' Members take implicit values from 0 in declaration order, so inserting or reordering
        ''' members changes the number of any status stored or compared as an integer.
        ''' </summary>
        Public Enum MailResponseStatus
            Success
            CreateJobSuccess
            SubmitJobFailed
            SubmitJobFailedBadAddress
            CreateJobFailed
            CreateAddressListFailed
            GetJobFailed
            GetJobCostFailed
            CreateDocumentFailed
            CreateDocumentFailedBadDimensions
            CreateLocalFileFailed
            CreateAndTweakLocalFileFailed
            CreateOrDownloadToLocalFileFailed
            CreateLocalBatchFileFailed
            CreateBatchFailed
            GenerateLetterFailed
            GetClientFailed
            GetRecipientPropertyAddressesFailed
            GetRecipientPropertyAddressFailed
            UnexpectedException
            InitialStatus
        End Enum


        Public Property Status As MailResponseStatus
        Public Property ErrorMessage As String
        Public Property ProviderCost As Decimal
        Public Property AlvinexCost As Decimal
        Public Property JobID As Integer
        Public Property AddressListID As Integer
        Public Property AlvinexBillDetail As BillDetail
        Public Property AlvinexInvoiceDetail As InvoiceDetail
        Public Property ReturnAddress As ClientInfo
    End Class

    ''' <summary>
    ''' Obsolete without True, so calls still compile but with a warning. Writes an affidavit PDF to
    ''' a file in FileStorageDirectoryPath and returns the file's full path.
    ''' </summary>
    <Obsolete("We are removing Affidavit attachments")>
    Public Function GenerateMailProcessedAffidavit(
        ConnectionString As String,
        ClientID As Integer,
        C2MDocumentName As String,
        C2MDocumentClass As String,
        C2MMailClass As String,
        JobName As String,
        MailToName As String, MailToAddress As String, MailToCity As String, MailToState As String, MailToZIP As String,
        SubmittedDateTime As DateTime, MailingDate As DateTime,
        FileStorageDirectoryPath As String, Optional OuterClientName As String = Nothing) As String

        ' CreateDirectory also builds any missing parent folders.
        If (Not Directory.Exists(FileStorageDirectoryPath)) Then
            Directory.CreateDirectory(FileStorageDirectoryPath)
        End If

        ' Both name parts pass through PathHelper.GetSafeFilename before they enter the file name;
        ' the raw MailToName is still printed in the document.
        Dim C2MDocumentNameSafe = PathHelper.GetSafeFilename(C2MDocumentName)
        Dim MailToNameSafe = PathHelper.GetSafeFilename(MailToName)

        ' Produces the form Affidavit-document-recipient-stamp.pdf, where the stamp is year,
        ' month, day, hour on the 12-hour clock, minute and second taken from SubmittedDateTime.
        Dim AffidavitFileName = "Affidavit-" & C2MDocumentNameSafe & "-" & MailToNameSafe & "-" & SubmittedDateTime.ToString("yyyyMMddhhmmss") & ".pdf"
        Dim AffidavitFilePath = Path.Combine(FileStorageDirectoryPath, AffidavitFileName)
        Dim ClientName As String
        ' Only Nothing triggers the database lookup; an empty OuterClientName is used as it is.
        If (OuterClientName Is Nothing) Then
            Dim Client = New Client
            Dim ClientContact As DataTable = Client.GetClient(ConnectionString, ClientID)
            ' Anything other than exactly one client row gives an empty name, so the attestation
            ' sentence still renders, with a blank where the name would be.
            If (ClientContact.Rows.Count = 1) Then
                ClientName = ClientContact(0)("CompanyName")
            Else
                ClientName = String.Empty
            End If
        Else
            ClientName = OuterClientName
        End If
        ' The file stays open from here until AffidavitDoc.Close at the end of the method.
        Dim AffidavitWriter As New PdfWriter(AffidavitFilePath)
        Dim AffidavitPDF As New PdfDocument(AffidavitWriter)
        AffidavitPDF.AddNewPage()
        Dim AffidavitDoc As New Document(AffidavitPDF)
        Dim Paragraph As Paragraph

        'Add logo
        Dim logoStream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream("RenriBex.Alvinex_Logo.jpg")
        Using ms = New MemoryStream
            logoStream.CopyTo(ms)
            Dim imageData = iText.IO.Image.ImageDataFactory.Create(ms.ToArray)
            Dim logoImage As New iText.Layout.Element.Image(imageData)
            logoImage.SetBackgroundColor(iText.Kernel.Colors.ColorConstants.BLACK)
            logoImage.SetWidth(100)
            logoImage.SetHorizontalAlignment(HorizontalAlignment.LEFT)
            AffidavitDoc.Add(logoImage)
        End Using

        Paragraph = New Paragraph("123 Sample St" & Environment.NewLine & "Anytown, ST 00000" & Environment.NewLine & Environment.NewLine)
        AffidavitDoc.Add(Paragraph)

        ' The date printed at the top is the server's date at generation time, not
        ' SubmittedDateTime or MailingDate.
        Paragraph = New Paragraph(DateTime.Today.ToString("MMMM d, yyyy") & Environment.NewLine & Environment.NewLine & Environment.NewLine & Environment.NewLine)
        AffidavitDoc.Add(Paragraph)

        Paragraph = New Paragraph("To Whom It May Concern:" & Environment.NewLine & Environment.NewLine)
        AffidavitDoc.Add(Paragraph)

        Paragraph = New Paragraph("By this affidavit, we attest that our customer, " & ClientName & ", did enter and mail through IxbeTix a mailing of the following description and detail:" & Environment.NewLine & Environment.NewLine)
        AffidavitDoc.Add(Paragraph)

        ' Two columns of 125 and 400 points. Cells are added as label and value pairs, so each
        ' pair fills one row.
        Dim widths As Single() = New Single() {125.0F, 400.0F}
        Dim pdfTable As Table = New Table(widths)

        Dim HelperClass As New ITextHelper

        HelperClass.AddCellToTable(pdfTable, "Document:", -1)
        HelperClass.AddCellToTable(pdfTable, C2MDocumentName, -1)

        HelperClass.AddCellToTable(pdfTable, "Mailing Type:", -1)
        HelperClass.AddCellToTable(pdfTable, C2MDocumentClass, -1)

        HelperClass.AddCellToTable(pdfTable, "Mail Class:", -1)
        HelperClass.AddCellToTable(pdfTable, C2MMailClass, -1)

        HelperClass.AddCellToTable(pdfTable, "Job #:", -1)
        HelperClass.AddCellToTable(pdfTable, JobName, -1)

        HelperClass.AddCellToTable(pdfTable, "Submitted:", -1)
        ' SubmittedDateTime.ToString() uses the current culture's default format, while
        ' MailingDate below is forced to M/d/yyyy.
        HelperClass.AddCellToTable(pdfTable, SubmittedDateTime.ToString(), -1)

        HelperClass.AddCellToTable(pdfTable, "Mailing Date:", -1)
        HelperClass.AddCellToTable(pdfTable, MailingDate.ToString("M/d/yyyy"), -1)
        AffidavitDoc.Add(pdfTable)

        Paragraph = New Paragraph(Environment.NewLine & "The above document was mailed to the following address: " & Environment.NewLine & Environment.NewLine)
        AffidavitDoc.Add(Paragraph)

        pdfTable = New Table(widths)
        HelperClass.AddCellToTable(pdfTable, "Name:", -1)
        HelperClass.AddCellToTable(pdfTable, MailToName, -1)

        HelperClass.AddCellToTable(pdfTable, "Address:", -1)

        ' Places the street line, then city, state and ZIP on a second line, all within one cell.
        HelperClass.AddCellToTable(pdfTable, MailToAddress & Environment.NewLine & MailToCity & ", " & MailToState & " " & MailToZIP, -1)
        AffidavitDoc.Add(pdfTable)

        Paragraph = New Paragraph(Environment.NewLine & "Alvinex automatically generates this affidavit so notarization is not available.")
        AffidavitDoc.Add(Paragraph)

        ' Closing the layout Document also closes the PdfDocument and writer, which completes the
        ' file on disk. Leaving the method before this line would leave an unfinished PDF.
        AffidavitDoc.Close()

        Return AffidavitFilePath
    End Function

    ''' <summary>
    ''' Builds the confirmation PDF for one job into outputStream from three sources: tracking rows
    ''' of type "IMB", the job record, and the recipient address reached through two address-list
    ''' calls. IsSuccess is set only after the document closes. Any exception becomes a Message and
    ''' a log entry instead of propagating.
    ''' </summary>
    Public Function GenerateConfirmationOfMailing(
        outputStream As Stream,
        RestURL As String, AuthInfo As String, JobID As Integer) As PFResult

        Dim returnData As New PFResult
        Try
            Dim tracking As New C2MJob.tracking
            ' These rows later fill the scan table from their dateTime, status and statusLocation
            ' columns.
            Dim trackingData As DataTable = tracking.GetTrackingForJob(RestURL, AuthInfo, JobID, "IMB", True)

            Dim job As New C2MJob.job
            Dim jobData As PFDataResponse = job.GetJobInfo(RestURL, AuthInfo, JobID)

            Dim XMLHelperClass = New XMLHelper
            ' The job's addressList field is a name. It is used both to find the list and, parsed
            ' as key/value text, to fill the Document cell.
            Dim jobObj As C2MJob.job = XMLHelperClass.Deserialize(Of C2MJob.job)(jobData.ReturnDataAsXML)

            Dim C2MAddressList = New C2MAddressList.addressList
            ' Requests at most one list matching the name, starting at offset 0, and lists(0)
            ' below takes it. If nothing matches, lists(0) throws, and the Catch turns that into a
            ' failed result.
            Dim C2MData = C2MAddressList.GetAddressListFromName(RestURL, AuthInfo, jobObj.addressList, NumberOfLists:=1, Offset:=0)
            Dim C2MAddressListData = XMLHelperClass.Deserialize(Of AddressListForGetAddressListFromName.addressLists)(C2MData.ReturnDataAsXML)
            Dim GetAddressListResults = C2MAddressList.GetAddressList(RestURL, AuthInfo, C2MAddressListData.lists(0).id, "")
            ' The deserialized addresses expose a single address, so the confirmation shows one
            ' recipient.
            Dim GetAddressListData = XMLHelperClass.Deserialize(Of C2MAddressForGetAddressList.addresses)(GetAddressListResults.ReturnDataAsXML)

            ' Eastern time, matching the time-zone statement in the first footer.
            Dim generatedDocDateTime = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time"))

            Using writer As New PdfWriter(outputStream)
                Using pdfDoc As New PdfDocument(writer)
                    writer.SetCloseStream(False) ' Prevents iText from closing the stream when the document is closed
                    ' The page size is set before the first page is added, so AddNewPage uses the
                    ' Letter size.
                    pdfDoc.SetDefaultPageSize(iText.Kernel.Geom.PageSize.LETTER)
                    pdfDoc.AddNewPage()
                    ' All layout goes through this Document. It is closed explicitly at the end,
                    ' before the Using blocks dispose pdfDoc and writer.
                    Dim linkDoc As New Document(pdfDoc)
                    Dim para As Paragraph

                    ' add Alvinex logo
                    Dim s = Assembly.GetExecutingAssembly().GetManifestResourceStream("RenriBex.Alvinex_MailFuze_Logo_RGB_medres.png")
                    Using ms = New MemoryStream
                        s.CopyTo(ms)
                        Dim imageData = iText.IO.Image.ImageDataFactory.Create(ms.ToArray)
                        Dim logoImage As New iText.Layout.Element.Image(imageData)
                        logoImage.SetBackgroundColor(iText.Kernel.Colors.ColorConstants.WHITE)
                        logoImage.SetWidth(100)
                        logoImage.SetHorizontalAlignment(HorizontalAlignment.LEFT)
                        linkDoc.Add(logoImage)
                    End Using

                    para = New Paragraph("Confirmation of Mailing")
                    para.SetTextAlignment(TextAlignment.CENTER)
                    para.SetBold()
                    para.SetFixedLeading(0)
                    linkDoc.Add(para)

                    para = New Paragraph("Created on " & generatedDocDateTime.ToString("yyyy-MM-dd HH:mm:ss") + Environment.NewLine + Environment.NewLine)
                    para.SetTextAlignment(TextAlignment.CENTER)
                    para.SetFixedLeading(11)
                    linkDoc.Add(para)

                    Dim explainText = "The purpose of this Confirmation of Mailing is to show the mail piece identified by the IMB number below has been delivered to the United States Postal Service for mailing.  In no way does the Confirmation of Mailing guarantee delivery to the recipient."
                    para = New Paragraph(explainText + Environment.NewLine + Environment.NewLine)
                    linkDoc.Add(para)

                    para = New Paragraph("ORDER INFORMATION")
                    para.SetBold()
                    linkDoc.Add(para)

                    'Mailing table
                    Dim pdfTable As Table
                    ' Two columns of 125 and 300 points; ITextHelper cells are added label first,
                    ' then value, one pair per row.
                    Dim widths As Single() = New Single() {125.0F, 300.0F}
                    pdfTable = New Table(widths)
                    Dim strHelper As New StringHelper
                    Dim textHelper As New ITextHelper
                    textHelper.AddCellToTable(pdfTable, "Mailing Type:", 10)
                    textHelper.AddCellToTable(pdfTable, jobObj.documentClass, 10)

                    textHelper.AddCellToTable(pdfTable, "Mail Class:", 10)
                    textHelper.AddCellToTable(pdfTable, jobObj.mailClass, 10)

                    textHelper.AddCellToTable(pdfTable, "Job #:", 10)
                    textHelper.AddCellToTable(pdfTable, jobObj.id, 10)

                    textHelper.AddCellToTable(pdfTable, "Document:", 10)
                    ' The value is taken from the address-list name by
                    ' StringHelper.GetValueForKey, with ';' and '=' passed as separators; what a
                    ' missing key yields is decided by that helper.
                    textHelper.AddCellToTable(pdfTable, strHelper.GetValueForKey(jobObj.addressList, "Document", ";", "="), 10)

                    textHelper.AddCellToTable(pdfTable, "Submitted:", 10)
                    textHelper.AddCellToTable(pdfTable, jobObj.submittedDate, 10)

                    linkDoc.Add(pdfTable)

                    'Recipient information
                    para = New Paragraph(Environment.NewLine & "RECIPIENT INFORMATION" + Environment.NewLine)
                    para.SetBold()
                    linkDoc.Add(para)

                    pdfTable = New Table(widths)
                    textHelper.AddCellToTable(pdfTable, "Name:", 10)
                    textHelper.AddCellToTable(pdfTable, GetAddressListData.address.name, 10)

                    textHelper.AddCellToTable(pdfTable, "Address:", 10)
                    ' address2 goes on a new line only when it is non-empty. Its Length is read
                    ' directly, so a Nothing address2 throws and the whole document ends in the
                    ' Catch.
                    Dim adrAddress = GetAddressListData.address.address1 & If(GetAddressListData.address.address2.Length > 0, Environment.NewLine & GetAddressListData.address.address2, String.Empty)
                    textHelper.AddCellToTable(pdfTable, adrAddress, 10)

                    textHelper.AddCellToTable(pdfTable, "City/State/Zip:", 10)
                    Dim adrCSZ = GetAddressListData.address.city & ", " & GetAddressListData.address.state & " " & GetAddressListData.address.postalCode
                    textHelper.AddCellToTable(pdfTable, adrCSZ, 10)

                    linkDoc.Add(pdfTable)

                    'USPS SCAN TRACING
                    para = New Paragraph(Environment.NewLine & "USPS INFORMED VISIBILITY SCAN TRACING - IMB# " & jobObj.tracking(0).barCode + Environment.NewLine)
                    para.SetBold()
                    linkDoc.Add(para)

                    Dim widthsTrack As Single() = New Single() {165.0F, 280.0F, 105.0F}
                    pdfTable = New Table(widthsTrack)

                    textHelper.AddCellToTable(pdfTable, "Date/Time", 10)
                    textHelper.AddCellToTable(pdfTable, "Status", 10)
                    textHelper.AddCellToTable(pdfTable, "Location", 10)

                    ' Each DataRow adds exactly three cells, with Nothing fields turned into empty
                    ' strings, so the three-column table stays aligned row by row. With no rows,
                    ' only the header row is shown.
                    For Each row As DataRow In trackingData.Rows
                        textHelper.AddCellToTable(pdfTable, If(row.Field(Of String)("dateTime"), ""), 10)
                        textHelper.AddCellToTable(pdfTable, If(row.Field(Of String)("status"), ""), 10)
                        textHelper.AddCellToTable(pdfTable, If(row.Field(Of String)("statusLocation"), ""), 10)
                    Next

                    linkDoc.Add(pdfTable)

                    Dim tableFooter1 = "All dates and times are adjusted and displayed in Eastern Time Zone with the exception of the USPS scan tracing where the dates and times are displayed according to the location of the event."
                    para = New Paragraph(Environment.NewLine + tableFooter1)
                    para.SetFontSize(8)
                    linkDoc.Add(para)

                    Dim tableFooter2 = "Alvinex LLC relies on third parties to assist us in processing and sending USPS mail.  Alvinex LLC has no control over the timeliness or whether the intended recipients of mail processed through MailFuze receive any communication sent.  Under no circumstances whatsoever shall either party be responsible to the other party for any incidental, special, consequential, or indirect damages of any kind whatsoever, provided the party against whom the damages are claimed has not acted in bad faith or engaged in willful misconduct."
                    para = New Paragraph(Environment.NewLine + tableFooter2)
                    para.SetFontSize(8)
                    linkDoc.Add(para)

                    linkDoc.Close()

                    ' Reached only if every step above succeeded; on any exception, IsSuccess is
                    ' never set here.
                    returnData.IsSuccess = True
                End Using
            End Using
        Catch ex As Exception
            ' The message is kept on the result for the caller and also logged together with the
            ' exception.
            returnData.Message = $"Error occurred while generating Confirmation of Mailing for JobID #{JobID} caused by {ex.Message}."
            _logger.LogError(ex, returnData.Message)
        End Try

        Return returnData
    End Function

    ''' <summary>
    ''' Resolves the class name to its ID and base AlvinexMargin, then hands both to the private
    ''' overload, which adds the optional charges. A name that matches zero or several rows returns
    ''' -3.
    ''' </summary>
    Public Function GetAlvinexMargin(ConnectionString As String, DocumentClass As String, Optional IncludeEnclosure As Boolean = False, Optional EnclosureID As Integer = -1, Optional IncludeConfirmationOfMailing As Boolean = False) As MailCostModel
        Dim clientDocumentClass = New C2MDocumentClass
        'GET CLIENT DOCUMENT CLASS INFORMATION FOR COSTS
        Dim clientDocumentClassInformation As DataTable = clientDocumentClass.GetDocumentClassFromName(ConnectionString, DocumentClass)
        If (clientDocumentClassInformation.Rows.Count <> 1) Then
            Return New MailCostModel With {.ReturnCode = -3, .ErrorMessage = "Could not get Document Class."}
        End If
        ' Both columns come back as Object. CInt and CDec below convert them, and a DBNull value
        ' would throw InvalidCastException.
        Dim DocumentClassID = clientDocumentClassInformation(0)("C2MDocumentClassID")
        Dim AlvinexMargin = clientDocumentClassInformation(0)("AlvinexMargin")

        Return GetAlvinexMargin(ConnectionString, CInt(DocumentClassID), CDec(AlvinexMargin), IncludeEnclosure, EnclosureID, IncludeConfirmationOfMailing)
    End Function

    ''' <summary>
    ''' Adds up the per-recipient margin: the class's base margin, plus
    ''' ConfirmationOfMailingAlvinexMargin when confirmation is included, plus the enclosure's
    ''' AlvinexMargin when an enclosure is included. For example, a base of 0.25, a confirmation
    ''' margin of 0.10 and an enclosure margin of 0.05 give 0.40 in TotalCost. ReturnCode is not set
    ''' on success, and GetMailingCostEstimate treats anything other than 0 as failure.
    ''' </summary>
    Private Function GetAlvinexMargin(ConnectionString As String, DocumentClassID As Integer, DocumentClassAlvinexMargin As Decimal, IncludeEnclosure As Boolean, EnclosureID As Integer, IncludeConfirmationOfMailing As Boolean) As MailCostModel
        Dim letterInfo As New MailCostModel
        Dim AlvinexMargin As Decimal = DocumentClassAlvinexMargin
        Dim EnclosureInformation As DataTable = Nothing

        If (IncludeEnclosure) Then
            ' The enclosure must match both this class and EnclosureID, and exactly one row is
            ' required; otherwise -3 is returned before the confirmation lookup runs.
            EnclosureInformation = New C2MEnclosure().GetEnclosureForDocumentClass(ConnectionString, DocumentClassID, EnclosureID)
            If (EnclosureInformation.Rows.Count <> 1) Then
                letterInfo.ReturnCode = -3
                letterInfo.ErrorMessage = "Could not get Enclosure."
                Return letterInfo
            End If
        End If

        If (IncludeConfirmationOfMailing) Then
            Dim documentClassInformation As DataTable = Nothing
            documentClassInformation = New C2MDocumentClass().GetDocumentClass(ConnectionString, DocumentClassID)
            If (documentClassInformation.Rows.Count <> 1) Then
                letterInfo.ReturnCode = -3
                letterInfo.ErrorMessage = "Could not get Document Class."
                Return letterInfo
            End If
            ' Adding a column value to a Decimal relies on late binding, so the column must hold a
            ' number.
            AlvinexMargin += documentClassInformation(0)("ConfirmationOfMailingAlvinexMargin")
        End If

        If (IncludeEnclosure AndAlso EnclosureInformation.Rows.Count = 1) Then
            ' Reached only when the enclosure lookup above returned its single row.
            AlvinexMargin += EnclosureInformation(0)("AlvinexMargin")
        End If

        letterInfo.TotalCost = AlvinexMargin
        Return letterInfo
    End Function

    ''' <summary>
    ''' Returns the class's page width and height, which SetDocumentTweakNeeds uses as the target
    ''' page size.
    ''' </summary>
    Private Function GetTargetDocumentDimensions(connectionString As String, documentClassId As Integer) As DocumentClassDimensions
        Dim docClassHandler = New C2MDocumentClass
        Return docClassHandler.GetDocumentClassDimensions(connectionString, documentClassId)
    End Function

    ''' <summary>
    ''' Generates the USPS Certified Mail Tracking document.
    ''' </summary>
    ''' <param name="RestURL">This is the REST API URL provided by C2M.</param>
    ''' <param name="AuthInfo">This is the authentication information provided by C2M.</param>
    ''' <param name="JobID">This is the ID of the Click2Mail job.</param>
    ''' <returns>A result whose IsSuccess is true if the process to generate the Certified Mail Tracking is successful; false otherwise.</returns>
    Public Async Function GenerateUspsCertifiedMailTracking(
        outputStream As Stream,
        RestURL As String, AuthInfo As String, JobID As Integer) As Task(Of PFResult)

        ' Follows the same steps as GenerateConfirmationOfMailing, but reads "IMPB" tracking rows
        ' and prints Certified Mail headings. Only the logo copy is awaited; the service calls run
        ' synchronously on the calling thread.
        Dim returnData As New PFResult
        Try
            Dim tracking As New C2MJob.tracking
            Dim trackingData As DataTable = tracking.GetTrackingForJob(
                RestURL, AuthInfo, JobID, "IMPB", True)

            Dim job As New C2MJob.job
            Dim jobData As PFDataResponse = job.GetJobInfo(RestURL, AuthInfo, JobID)

            Dim XMLHelperClass = New XMLHelper
            Dim jobObj As C2MJob.job = XMLHelperClass.Deserialize(Of C2MJob.job)(jobData.ReturnDataAsXML)

            Dim C2MAddressList = New C2MAddressList.addressList
            Dim C2MData = C2MAddressList.GetAddressListFromName(
                RestURL, AuthInfo, jobObj.addressList, NumberOfLists:=1, Offset:=0)
            Dim C2MAddressListData = XMLHelperClass.Deserialize(Of AddressListForGetAddressListFromName.addressLists)(C2MData.ReturnDataAsXML)
            Dim GetAddressListResults = C2MAddressList.GetAddressList(
                RestURL, AuthInfo, C2MAddressListData.lists(0).id, "")
            Dim GetAddressListData = XMLHelperClass.Deserialize(Of C2MAddressForGetAddressList.addresses)(GetAddressListResults.ReturnDataAsXML)

            Dim generatedDocDateTime = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time"))

            ' Set up the writer and the document that iText will use to generate the certificate.
            Using writer As New PdfWriter(outputStream)
                ' SetCloseStream(False) is never called here, so under iText's default the writer
                ' closes outputStream when it is disposed.
                Using pdfDoc As New PdfDocument(writer)
                    pdfDoc.SetDefaultPageSize(iText.Kernel.Geom.PageSize.LETTER)
                    pdfDoc.AddNewPage()
                    Dim doc As New Document(pdfDoc)
                    Dim para As Paragraph

                    ' add Alvinex logo
                    Dim s = Assembly.GetExecutingAssembly().GetManifestResourceStream("RenriBex.Alvinex_MailFuze_Logo_RGB_medres.png")
                    Using ms = New MemoryStream
                        ' This is the only awaited step; it copies the embedded logo into memory
                        ' for ImageDataFactory.
                        Await s.CopyToAsync(ms)
                        Dim imageData = iText.IO.Image.ImageDataFactory.Create(ms.ToArray)
                        Dim logoImage As New iText.Layout.Element.Image(imageData)
                        logoImage.SetBackgroundColor(iText.Kernel.Colors.ColorConstants.WHITE)
                        logoImage.SetWidth(100)
                        logoImage.SetHorizontalAlignment(HorizontalAlignment.LEFT)
                        doc.Add(logoImage)
                    End Using

                    para = New Paragraph("USPS Certified Mail® Tracking")
                    para.SetTextAlignment(TextAlignment.CENTER)
                    para.SetBold()
                    para.SetFixedLeading(0)
                    doc.Add(para)

                    para = New Paragraph("Created on " & generatedDocDateTime.ToString("yyyy-MM-dd HH:mm:ss") + Environment.NewLine + Environment.NewLine)
                    para.SetTextAlignment(TextAlignment.CENTER)
                    para.SetFixedLeading(11)
                    doc.Add(para)

                    Dim explainText = "The mail piece identified by the IMPB Tracking Number below has been given to the United States Postal Service for mailing. In Return, the United States Postal Service has provided the IMPB Tracking Number to prove its acceptance of the document. All information In the Recipient Information and USPS Tracking sections was provided by the United States Postal Service."
                    para = New Paragraph(explainText + Environment.NewLine + Environment.NewLine)
                    doc.Add(para)

                    para = New Paragraph("ORDER INFORMATION")
                    para.SetBold()
                    doc.Add(para)

                    'Mailing table
                    Dim pdfTable As Table
                    Dim widths As Single() = New Single() {125.0F, 300.0F}
                    pdfTable = New Table(widths)
                    Dim strHelper As New StringHelper
                    Dim textHelper As New ITextHelper
                    textHelper.AddCellToTable(pdfTable, "Mailing Type:", 10)
                    textHelper.AddCellToTable(pdfTable, jobObj.documentClass, 10)

                    textHelper.AddCellToTable(pdfTable, "Mail Class:", 10)
                    textHelper.AddCellToTable(pdfTable, jobObj.mailClass, 10)

                    textHelper.AddCellToTable(pdfTable, "Job #:", 10)
                    textHelper.AddCellToTable(pdfTable, jobObj.id, 10)

                    textHelper.AddCellToTable(pdfTable, "Document:", 10)
                    textHelper.AddCellToTable(pdfTable, strHelper.GetValueForKey(jobObj.addressList, "Document", ";", "="), 10)

                    textHelper.AddCellToTable(pdfTable, "Submitted:", 10)
                    textHelper.AddCellToTable(pdfTable, jobObj.submittedDate, 10)

                    doc.Add(pdfTable)

                    'Recipient information (Before USPS CoA)
                    para = New Paragraph(Environment.NewLine & "RECIPIENT INFORMATION (before USPS COA)" + Environment.NewLine)
                    para.SetBold()
                    doc.Add(para)

                    ' Reuses the two-column widths, with one label and value pair per row.
                    pdfTable = New Table(widths)
                    textHelper.AddCellToTable(pdfTable, "Name:", 10)
                    textHelper.AddCellToTable(pdfTable, GetAddressListData.address.name, 10)

                    textHelper.AddCellToTable(pdfTable, "Address:", 10)
                    Dim adrAddress = GetAddressListData.address.address1 & If(GetAddressListData.address.address2.Length > 0, Environment.NewLine & GetAddressListData.address.address2, String.Empty)
                    textHelper.AddCellToTable(pdfTable, adrAddress, 10)

                    textHelper.AddCellToTable(pdfTable, "City/State/Zip:", 10)
                    Dim adrCSZ = GetAddressListData.address.city & ", " & GetAddressListData.address.state & " " & GetAddressListData.address.postalCode
                    textHelper.AddCellToTable(pdfTable, adrCSZ, 10)

                    doc.Add(pdfTable)

                    'USPS SCAN TRACING
                    para = New Paragraph(Environment.NewLine & "USPS TRACKING – IMPB# " & jobObj.tracking(0).barCode + Environment.NewLine)
                    para.SetBold()
                    doc.Add(para)

                    Dim widthsTrack As Single() = New Single() {165.0F, 280.0F, 105.0F}
                    pdfTable = New Table(widthsTrack)

                    textHelper.AddCellToTable(pdfTable, "Date/Time", 10)
                    textHelper.AddCellToTable(pdfTable, "Status", 10)
                    textHelper.AddCellToTable(pdfTable, "Location", 10)

                    ' Three cells per row with Nothing turned into empty strings, as in the
                    ' confirmation document, so the columns stay aligned.
                    For Each row As DataRow In trackingData.Rows
                        textHelper.AddCellToTable(pdfTable, If(row.Field(Of String)("dateTime"), ""), 10)
                        textHelper.AddCellToTable(pdfTable, If(row.Field(Of String)("status"), ""), 10)
                        textHelper.AddCellToTable(pdfTable, If(row.Field(Of String)("statusLocation"), ""), 10)
                    Next

                    doc.Add(pdfTable)

                    Dim tableFooter1 = "All dates and times are adjusted and displayed in Eastern Time Zone with the exception of the USPS scan tracing where the dates and times are displayed according to the location of the event."
                    para = New Paragraph(Environment.NewLine + tableFooter1)
                    para.SetFontSize(8)
                    doc.Add(para)

                    Dim tableFooter2 = "Alvinex LLC relies on third parties (including the United States Postal Service) to assist us in processing and sending USPS mail. Alvinex LLC has no control over the timeliness of the USPS or whether the intended recipients of mail processed through MailFuze receive any communication sent. Under no circumstances whatsoever shall either party be responsible to the other party for any incidental, special, consequential, or indirect damages of any kind whatsoever, provided the party against whom the damages are claimed has not acted in bad faith or engaged in willful misconduct."
                    para = New Paragraph(Environment.NewLine + tableFooter2)
                    para.SetFontSize(8)
                    doc.Add(para)

                    doc.Close()

                    ' Set only after doc.Close has written the whole document.
                    returnData.IsSuccess = True

                End Using
            End Using
        Catch ex As Exception
            returnData.Message = $"Error occurred while generating USPS Certified Mail Tracking for JobID #{JobID} caused by {ex.Message}."
            ' A structured log template: JobID and Message are named placeholders filled from the
            ' trailing arguments, so log sinks can keep them as separate fields.
            _logger.LogError(ex, "Error occurred while generating USPS Certified Mail Tracking for JobID #{JobID} caused by {Message}.", JobID, ex.Message)
        End Try

        Return returnData
    End Function

    ''' <summary>
    ''' Sizes a fixed PDF with no document-class context: it passes Nothing as the connection string
    ''' and -1 as the class ID to the full overload, which forwards both to the dimensions lookup.
    ''' </summary>
    Public Async Function GetFixedLetterInfo(blobService As IBlobService, FixedLetterPath As DownloadBlobRequest, resizePermitted As Boolean) As Task(Of MailCostModel)
        Return Await GetFixedLetterInfo(blobService, Nothing, FixedLetterPath, -1, resizePermitted)
    End Function

    ''' <summary>
    ''' Confirms the blob exists, downloads it into memory, and fills size, page count and tweak
    ''' flags as GetRentManagerLetterInfo does. -1 is the only error code set, for a missing blob or
    ''' a failed existence check.
    ''' </summary>
    Public Async Function GetFixedLetterInfo(blobService As IBlobService, connectionString As String, FixedLetterPath As DownloadBlobRequest, documentClassID As Integer, resizePermitted As Boolean) As Task(Of MailCostModel)
        Dim letterInfo As New MailCostModel
        Dim letterExists As Boolean = False
        Dim errorDetail As String = String.Empty

        Try
            Dim existsRequest As New GetBlobRequest(FixedLetterPath.Container, FixedLetterPath.Blob)
            ' CancellationToken.None means the caller cannot cancel the existence check.
            letterExists = Await blobService.ExistsAsync(existsRequest, CancellationToken.None)
        Catch ex As Exception
            ' The exception's message is folded into the error text rather than rethrown.
            errorDetail = "; caused by " & ex.Message
        Finally
            ' Finally runs on both paths. An exception leaves letterExists False, so both a thrown
            ' check and a plain "not found" set -1.
            If (Not letterExists) Then
                letterInfo.ReturnCode = -1
                letterInfo.ErrorMessage = "Could not find fixed letter." & errorDetail
            End If
        End Try

        ' The early return is decided here, after the Try, based on the code the Finally block
        ' set.
        If (letterInfo.ReturnCode = -1) Then
            Return letterInfo
        End If

        Using target As New MemoryStream()
            ' The blob can disappear between the two calls. When Exists is False, the model comes
            ' back with no size, page count or flags, and no error code is set here.
            Using downloadResponse = Await blobService.DownloadAsync(FixedLetterPath)
                If (downloadResponse.Exists) Then
                    ' Copies the whole blob into memory, then rewinds so PdfReader reads from the
                    ' start.
                    Await downloadResponse.Content.CopyToAsync(target)
                    target.Position = 0
                    letterInfo.DocumentSizeInBytes = target.Length

                    ' When reached through the shorter overload, connectionString is Nothing and
                    ' documentClassID is -1.
                    Dim documentClassDimensions = GetTargetDocumentDimensions(connectionString, documentClassID)

                    Using pdf As New PdfDocument(New PdfReader(target))
                        letterInfo.DocumentPageCount = pdf.GetNumberOfPages.ToString()
                        ' Runs inside the Using that owns pdf, so the document is still open when
                        ' the tweak check reads its pages.
                        SetDocumentTweakNeeds(blobService, letterInfo, pdf, documentClassDimensions, resizePermitted)
                    End Using
                End If
            End Using
        End Using

        Return letterInfo
    End Function

End Class
