' Records mail-sending transactions in SQL Server, along with the charges, invoices, bills and
' detail lines tied to them, by building each statement as a formatted SQL string. A caller first
' creates a SendMailTransaction row with CreateTransaction, which resolves the enum key to a type
' ID. It then passes the returned ID to CreateCharge for a single row, or to one of the nested
' queue classes. Each queue buffers items in memory through its Queue method and writes them only
' when Run is called, one connection per group of items. The invoice and bill queues each own a
' detail queue that they fill while queuing and flush at the end of their own Run, and every Run
' reports success by comparing stored row counts with the number of queued items.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.Logging
Imports Alvinex.Core.Extensions

Public Class SendMailTransaction
    ''' <summary>
    ''' GetTransactionTypeID looks rows up by the member's name, not its numeric value. Renaming a
    ''' member changes the Key it searches for, while renumbering has no effect on that lookup.
    ''' </summary>
    Public Enum SendMailTransactionType
        RentManagerChargeTenant = 0
        RentManagerInvoiceOwner = 1
        RentManagerInvoiceAlvinexClient = 2
    End Enum
    ''' <summary>
    ''' Returns the ID of the SendMailTransactionType row whose Key column equals the enum member's
    ''' name as produced by ToString.
    ''' </summary>
    Public Function GetTransactionTypeID(ByVal connectionString As String,
                                         ByVal transactionTypeKey As SendMailTransactionType) As Integer
        Dim sqlHelper As New SQLServerHelper
        Dim sql = "Select ID From SendMailTransactionType Where [Key] = '{0}'"

        Try
            Return sqlHelper.ExecuteScalar(Of Integer)(connectionString,
                                                       String.Format(sql, transactionTypeKey.ToString))
        Catch ex As Exception
            ' Any failure inside the lookup reaches callers only as an ApplicationException whose
            ' message names the key.
            Throw New ApplicationException(String.Format("Could not load SendMailTransactionType ['{0}'] by Key", transactionTypeKey))
        End Try
    End Function

    ''' <summary>
    ''' Inserts one SendMailTransaction row and returns its ID. That ID becomes the
    ''' SendMailTransactionID used by CreateCharge and by the queue constructors.
    ''' </summary>
    Public Function CreateTransaction(ByVal connectionString As String,
                                      ByVal transactionTypeKey As SendMailTransactionType,
                                      ByVal sendMailID As Guid) As Guid

        Dim sqlHelper As New SQLServerHelper
        Dim id As Guid = Guid.NewGuid
        ' The type lookup runs before the insert, so an unknown key throws before any row is
        ' written.
        Dim transactionTypeID As Integer = GetTransactionTypeID(connectionString, transactionTypeKey)
        Dim sql As String = String.Format("Insert Into SendMailTransaction (ID, SendMailID, SendMailTransactionTypeID)
                Values ('{0}', '{1}', '{2}')",
                id,
                sendMailID,
                transactionTypeID)

        sqlHelper.ExecuteSQLStatement(connectionString,
                                      sql)

        ' The ID is generated on the client, so callers can use it as a foreign key without
        ' reading the row back.
        Return id
    End Function

    ''' <summary>
    ''' Writes a single SendMailTransactionCharge row immediately and returns the new row's ID.
    ''' SaveChargeQueue is the batched alternative.
    ''' </summary>
    Public Function CreateCharge(ByVal connectionString As String,
                                 ByVal sendMailTransactionID As Guid,
                                 ByVal c2mJobID As Integer,
                                 ByVal chargeID As Integer,
                                 ByVal accountID As Integer,
                                 ByVal accountType As String,
                                 ByVal propertyID As Integer,
                                 ByVal unitID As Integer?,
                                 ByVal amount As Decimal,
                                 ByVal comment As String) As Guid

        Dim sqlHelper As New SQLServerHelper
        Dim sql As String
        Dim sendMailTransactionChargeID As Guid = Guid.NewGuid

        ' GUIDs and text go into quoted placeholders and numbers into unquoted ones. A missing
        ' unitID is written as the bare keyword NULL, so a value of 12 gives 12 and Nothing gives
        ' NULL.
        sql = String.Format("Insert Into [dbo].[SendMailTransactionCharge] ([ID],[SendMailTransactionID],[C2MJobID],[ChargeID],
                        [AccountID],[AccountType],[PropertyID],[UnitID],
                        [Amount],[Comment]
                )
                Values ('{0}', '{1}', {2}, {3},
                    {4}, '{5}', {6}, {7},
                    {8}, '{9}'
                )",
            sendMailTransactionChargeID,
            sendMailTransactionID,
            c2mJobID,
            chargeID,
            accountID,
            sqlHelper.PrepareStringForSQL(accountType),
            propertyID,
            If(unitID.HasValue, unitID.GetValueOrDefault, "NULL"),
            amount,
            sqlHelper.PrepareStringForSQL(comment))

        sqlHelper.ExecuteSQLStatement(connectionString,
                                      sql)

        ' The returned ID is the one created above, not one read from the database.
        Return sendMailTransactionChargeID
    End Function

    ''' <summary>
    ''' Collects charges for one SendMailTransactionID and saves them in bulk when Run is called.
    ''' Nothing reaches the database before Run.
    ''' </summary>
    Public Class SaveChargeQueue
        Private Property Queue As List(Of QueueItem)
        Private Property SendMailTransactionID As Guid
        Private Property ConnectionString As String
        Public Sub New(ByVal ConnectionString As String, ByVal SendMailTransactionID As Guid)
            Me.ConnectionString = ConnectionString
            Me.SendMailTransactionID = SendMailTransactionID
            Me.Queue = New List(Of QueueItem)
        End Sub
        ''' <summary>
        ''' Adds the item without checks. The given SendMailTransactionChargeID becomes the row's ID
        ''' and primary key in the batch's table variable, so repeating one within a batch makes
        ''' that batch's insert fail.
        ''' </summary>
        Public Sub QueueCharge(ByVal Charge As Charge,
                               ByVal SendMailTransactionChargeID As Guid,
                               ByVal C2MJobID As Integer)
            Me.Queue.Add(New QueueItem(Charge, SendMailTransactionChargeID, C2MJobID))
        End Sub
        Public Function Run() As Boolean
            Dim sqlHelper As New SQLServerHelper
            Dim sendMailTransaction As New SendMailTransaction
            ' Each batch loads its rows into a table variable and merges them into
            ' SendMailTransactionCharge. Only rows whose C2MJobID does not already exist there are
            ' inserted, and existing matches are left untouched. The final SELECT counts how many
            ' of this batch's IDs are now present in the target table.
            Dim sql As String = "
Declare @Charges AS Table (
		ID uniqueidentifier primary key not null,
		SendMailTransactionID uniqueidentifier,
		C2MJobID int not null,
		ChargeID int not null,
		AccountID int not null,
		AccountType varchar(50) not null,
		PropertyID int null,
		UnitID int null,
		Amount decimal(10,2) not null,
		Comment varchar(500) not null,
		TransactionDate date not null
);

INSERT INTO @Charges ([ID],[SendMailTransactionID],[C2MJobID],
                      [ChargeID],[AccountID],[AccountType],[PropertyID],
                      [UnitID],[Amount],[Comment],[TransactionDate]) VALUES {0};

MERGE SendMailTransactionCharge ChargesTarget
USING @Charges As ChargesSource
    ON ChargesSource.C2MJobID = ChargesTarget.C2MJobID
WHEN NOT MATCHED BY TARGET
	THEN INSERT ([ID],[SendMailTransactionID],[C2MJobID],
                      [ChargeID],[AccountID],[AccountType],[PropertyID],
                      [UnitID],[Amount],[Comment],[TransactionDate])
            VALUES (ChargesSource.[ID],ChargesSource.[SendMailTransactionID],ChargesSource.[C2MJobID],
                      ChargesSource.[ChargeID],ChargesSource.[AccountID],ChargesSource.[AccountType],ChargesSource.[PropertyID],
                      ChargesSource.[UnitID],ChargesSource.[Amount],ChargesSource.[Comment],ChargesSource.[TransactionDate]);

SELECT COUNT(CT.ID) FROM SendMailTransactionCharge CT
    INNER JOIN @Charges CS on CT.ID = CS.ID;
"
            ' Running total of stored charge rows across all batches, compared with the queue size
            ' at the end.
            Dim i As Integer = 0
            ' The batch size of 1000 matches SQL Server's limit on rows in a single INSERT ...
            ' VALUES list.
            For Each Batch As IEnumerable(Of QueueItem) In Me.Queue.Batch(1000)
                ' Each batch runs on its own connection with no enclosing transaction, so batches
                ' already written stay stored if a later batch throws.
                Using conn As New SqlConnection(ConnectionString)
                    ' A UnitID of -1 is written as NULL. Wrapping TransactionDate in SqlDateTime
                    ' throws for dates outside SqlDateTime's range of 1753 to 9999, such as
                    ' DateTime.MinValue.
                    Dim batchSql As String = String.Format(sql, String.Join(",", Batch.Select(Function(x) String.Format("(
                        '{0}', '{1}', {2}, {3},
                        {4}, '{5}', {6}, {7},
                        {8}, '{9}', '{10}'
                    )",
            x.SendMailTransactionChargeID,
            Me.SendMailTransactionID,
            x.JobID,
            x.ChargeID,
            x.AccountID,
            sqlHelper.PrepareStringForSQL(x.AccountType),
            x.PropertyID,
            If(x.UnitID = -1, "NULL", x.UnitID),
            x.Amount,
            sqlHelper.PrepareStringForSQL(x.Comment),
            New SqlTypes.SqlDateTime(x.TransactionDate).ToInvariantSqlString))))
                    conn.Open()
                    Dim cmd As New SqlCommand(batchSql, conn)
                    Dim rs = cmd.ExecuteScalar
                    ' Adds the batch's count only when the scalar is neither Nothing nor DBNull.
                    If Not rs Is DBNull.Value And Not rs Is Nothing Then i += CInt(rs)
                    conn.Close()
                End Using
            Next

            ' For example, if 3 charges are queued and one C2MJobID was already saved earlier, the
            ' MERGE inserts 2 rows, the count is 2, and Run returns False. An empty queue returns
            ' True because 0 equals 0.
            Return (i = Queue.Count)
        End Function
        ''' <summary>
        ''' Copies the base Charge's fields into a derived object so that the transaction-charge ID
        ''' and C2MJobID travel with the charge data.
        ''' </summary>
        Private Class QueueItem
            Inherits Charge
            Public Property SendMailTransactionChargeID As Guid
            Public Property JobID As Integer
            Public Sub New(ByVal Charge As Charge,
                           ByVal SendMailTransactionChargeID As Guid,
                           ByVal C2MJobID As Integer)
                Me.AccountID = Charge.AccountID
                Me.AccountType = Charge.AccountType
                Me.Amount = Charge.Amount
                Me.ChargeID = Charge.ChargeID
                Me.ChargeTypeID = Charge.ChargeTypeID
                Me.Comment = Charge.Comment
                Me.ID = Charge.ID
                Me.PropertyID = Charge.PropertyID
                Me.UnitID = Charge.UnitID
                Me.TransactionDate = Charge.TransactionDate

                Me.SendMailTransactionChargeID = SendMailTransactionChargeID
                Me.JobID = C2MJobID
            End Sub
        End Class
    End Class
    ''' <summary>
    ''' Buffers invoices for one SendMailTransactionID and fills an owned SaveInvoiceDetailQueue
    ''' with each invoice's detail lines as they are queued.
    ''' </summary>
    Public Class SaveInvoiceQueue
        Private Property Queue As List(Of QueueItem)
        Private Property SendMailTransactionID As Guid
        Private Property ConnectionString As String
        Private Property InvoiceDetailQueue As SaveInvoiceDetailQueue
        ''' <summary>
        ''' Captures the first digit run inside "(REF#...)" in a detail comment. For example,
        ''' "Postage (REF# 4521)" yields "4521", and "(REF#12a)" yields "12".
        ''' </summary>
        Private ReadOnly InvoiceDetailsCommentJobIDFilter As New Regex("^.*?\(REF#[^\d]*(\d+)[^\d]*\).*$", RegexOptions.Compiled)
        Public Sub New(ByVal ConnectionString As String, ByVal SendMailTransactionID As Guid)
            Me.ConnectionString = ConnectionString
            Me.SendMailTransactionID = SendMailTransactionID
            Me.Queue = New List(Of QueueItem)
            Me.InvoiceDetailQueue = New SaveInvoiceDetailQueue(ConnectionString)
        End Sub
        ''' <summary>
        ''' Queues the invoice and then each of its detail lines, using the detail's MetaTag as the
        ''' C2MJobID.
        ''' </summary>
        Public Sub QueueInvoice(ByVal Invoice As Invoice,
                                ByVal SendMailTransactionInvoiceID As Guid,
                                Optional logger As Microsoft.Extensions.Logging.ILogger = Nothing)
            ' Substituting a no-op logger lets the logging calls below run even when no logger is
            ' passed.
            If logger Is Nothing Then logger = Microsoft.Extensions.Logging.Abstractions.NullLogger.Instance
            Me.Queue.Add(New QueueItem(Invoice, SendMailTransactionInvoiceID))
            ' Limits the fallback warning to the first detail in this call that needs it. The
            ' error for an unmatched comment is logged for every such detail.
            Dim logged = True
            For Each JobDetail In Invoice.InvoiceDetails
                If String.IsNullOrEmpty(JobDetail.MetaTag) Then
                    ' Regex.Match throws ArgumentNullException if the comment is Nothing.
                    Dim match = InvoiceDetailsCommentJobIDFilter.Match(JobDetail.Comment)
                    If (match.Success) Then
                        If (logged) Then
                            logger?.LogWarning($"MetaTag empty, using comment.")
                            logged = False
                        End If
                        ' Assigns the recovered digits to the detail's MetaTag so the parse below
                        ' has a value.
                        JobDetail.MetaTag = match.Groups(1).Value
                    Else
                        logger?.LogError($"MetaTag empty, no match found in comment.")
                    End If
                End If

                ' Integer.Parse throws if MetaTag is still empty or not numeric. Because the
                ' invoice was added to the queue first, the queue then holds the invoice with only
                ' some of its details.
                Me.InvoiceDetailQueue.QueueInvoiceDetail(JobDetail, Integer.Parse(JobDetail.MetaTag), SendMailTransactionInvoiceID)
            Next
        End Sub
        ''' <summary>
        ''' Inserts all queued invoices in batches, then runs the detail queue, so the parent
        ''' invoice rows exist before the detail rows that reference them are written.
        ''' </summary>
        Public Function Run() As Boolean
            Dim sqlHelper As New SQLServerHelper
            Dim sendMailTransaction As New SendMailTransaction
            Dim sql As String = "
INSERT INTO SendMailTransactionInvoice ([ID],[SendMailTransactionID],[InvoiceID],[PropertyID],[AccountID],
            [Comment],[DueDate],[InvoiceDate],[TermID],[SubTotal],[TotalAmount]) VALUES {0};
"
            Dim i As Integer = 0
            For Each Batch As IEnumerable(Of QueueItem) In Me.Queue.Batch(1000)
                Using conn As New SqlConnection(ConnectionString)
                    ' DueDate and InvoiceDate are subject to the same SqlDateTime range limit as
                    ' charge dates, and the invoice's comment goes through PrepareStringForSQL
                    ' before quoting.
                    Dim batchSql As String = String.Format(sql, String.Join(",", Batch.Select(Function(x) String.Format("(
                        '{0}', '{1}', {2}, {3}, {4},
                        '{5}', '{6}', '{7}',
                        {8}, {9}, {10}
                    )",
            x.SendMailTransactionInvoiceID,
            Me.SendMailTransactionID,
            x.InvoiceID,
            x.PropertyID,
            x.AccountID,
            sqlHelper.PrepareStringForSQL(x.Comment),
            New SqlTypes.SqlDateTime(x.DueDate).ToInvariantSqlString,
            New SqlTypes.SqlDateTime(x.InvoiceDate).ToInvariantSqlString,
            x.TermID,
            x.SubTotal,
            x.TotalAmount))))
                    conn.Open()
                    Dim cmd As New SqlCommand(batchSql, conn)
                    ' ExecuteNonQuery returns the number of rows affected by the INSERT, which is
                    ' added to the running total.
                    i += cmd.ExecuteNonQuery
                    conn.Close()
                End Using
            Next

            ' VB's And does not short-circuit, so the detail queue's Run executes even when the
            ' invoice count already differs from the queue size.
            Return (i = Queue.Count And Me.InvoiceDetailQueue.Run)
        End Function
        ''' <summary>
        ''' Copies the base Invoice's fields and attaches the SendMailTransactionInvoiceID that the
        ''' detail rows point to.
        ''' </summary>
        Private Class QueueItem
            Inherits Invoice
            Public Property SendMailTransactionInvoiceID As Guid
            Public Sub New(ByVal Invoice As Invoice,
                           ByVal SendMailTransactionInvoiceID As Guid)
                Me.AccountID = Invoice.AccountID
                Me.Comment = Invoice.Comment
                Me.DueDate = Invoice.DueDate
                Me.InvoiceDate = Invoice.InvoiceDate
                Me.InvoiceID = Invoice.InvoiceID
                Me.PropertyID = Invoice.PropertyID
                Me.SubTotal = Invoice.SubTotal
                Me.TermID = Invoice.TermID
                Me.TotalAmount = Invoice.TotalAmount

                Me.SendMailTransactionInvoiceID = SendMailTransactionInvoiceID
            End Sub
        End Class
    End Class
    ''' <summary>
    ''' Buffers invoice detail lines, each carrying a C2MJobID and its parent
    ''' SendMailTransactionInvoiceID. Its Run is called by SaveInvoiceQueue.Run.
    ''' </summary>
    Public Class SaveInvoiceDetailQueue
        Private Property Queue As List(Of QueueItem)
        Private Property ConnectionString As String
        Public Sub New(ByVal ConnectionString As String)
            Me.ConnectionString = ConnectionString
            Me.Queue = New List(Of QueueItem)
        End Sub
        ''' <summary>
        ''' Callers pass the C2MJobID already parsed from the detail's MetaTag.
        ''' </summary>
        Public Sub QueueInvoiceDetail(ByVal InvoiceDetail As InvoiceDetail,
                                      ByVal C2MJobID As Integer,
                                      ByVal SendMailTransactionInvoiceID As Guid)
            Me.Queue.Add(New QueueItem(InvoiceDetail, C2MJobID, SendMailTransactionInvoiceID))
        End Sub
        Public Function Run() As Boolean
            Dim sqlHelper As New SQLServerHelper
            Dim sendMailTransaction As New SendMailTransaction
            Dim sql As String = "
INSERT INTO SendMailTransactionInvoiceDetail ([SendMailTransactionInvoiceID],[C2MJobID],[InvoiceDetailID],
    [PropertyID],[AccountID],[Comment],[InventoryItemID],[ChargeTypeID],
    [Quantity],[UnitCost]) VALUES {0};
"
            Dim i As Integer = 0
            For Each Batch As IEnumerable(Of QueueItem) In Me.Queue.Batch(1000)
                Using conn As New SqlConnection(ConnectionString)
                    ' Only the comment goes through PrepareStringForSQL. The ID columns and the
                    ' amounts are formatted straight into the VALUES list.
                    Dim batchSql As String = String.Format(sql, String.Join(",", Batch.Select(Function(x) String.Format("(
                        '{0}', '{1}', {2}, {3}, {4},
                        '{5}', {6}, {7},
                        {8}, {9}
                    )",
            x.SendMailTransactionInvoiceID,
            x.C2MJobID,
            x.InvoiceDetailID,
            x.PropertyID,
            x.AccountID,
            sqlHelper.PrepareStringForSQL(x.Comment),
            x.InventoryItemID,
            x.ChargeTypeID,
            x.Quantity,
            x.UnitCost))))
                    conn.Open()
                    Dim cmd As New SqlCommand(batchSql, conn)
                    i += cmd.ExecuteNonQuery
                    conn.Close()
                End Using
            Next

            ' True only when the number of inserted rows equals the number of queued details. With
            ' no details queued, it returns True.
            Return (i = Queue.Count)
        End Function
        ''' <summary>
        ''' Copies the base InvoiceDetail's fields plus the job and parent invoice links used in the
        ''' INSERT.
        ''' </summary>
        Private Class QueueItem
            Inherits InvoiceDetail
            Public Property C2MJobID As Integer
            Public Property SendMailTransactionInvoiceID As Guid
            Public Sub New(ByVal InvoiceDetail As InvoiceDetail,
                           ByVal C2MJobID As Integer,
                           ByVal SendMailTransactionInvoiceID As Guid)
                Me.AccountID = InvoiceDetail.AccountID
                Me.ChargeTypeID = InvoiceDetail.ChargeTypeID
                Me.Comment = InvoiceDetail.Comment
                Me.InventoryItemID = InvoiceDetail.InventoryItemID
                Me.InvoiceID = InvoiceDetail.InvoiceID
                Me.InvoiceDetailID = InvoiceDetail.InvoiceDetailID
                Me.PropertyID = InvoiceDetail.PropertyID
                Me.Quantity = InvoiceDetail.Quantity
                Me.UnitCost = InvoiceDetail.UnitCost

                Me.C2MJobID = C2MJobID
                Me.SendMailTransactionInvoiceID = SendMailTransactionInvoiceID
            End Sub
        End Class
    End Class
    ''' <summary>
    ''' Buffers bills for one SendMailTransactionID and fills an owned SaveBillDetailQueue with each
    ''' bill's detail lines.
    ''' </summary>
    Public Class SaveBillQueue
        Private Property SendMailTransactionID As Guid
        Private Property Queue As List(Of QueueItem)
        Private Property ConnectionString As String
        Private Property BillDetailQueue As SaveBillDetailQueue

        Public Sub New(ByVal ConnectionString As String,
                       ByVal SendMailTransactionID As Guid)
            Me.ConnectionString = ConnectionString
            Me.SendMailTransactionID = SendMailTransactionID
            Me.Queue = New List(Of QueueItem)
            Me.BillDetailQueue = New SaveBillDetailQueue(ConnectionString)
        End Sub
        ''' <summary>
        ''' The SendMailTransactionInvoiceID is optional and links the bill to an invoice row when
        ''' one exists.
        ''' </summary>
        Public Sub QueueBill(ByVal Bill As Bill,
                             ByVal SendMailTransactionBillID As Guid,
                             ByVal SendMailTransactionInvoiceID As Guid?)
            Me.Queue.Add(New QueueItem(Bill, SendMailTransactionBillID, SendMailTransactionInvoiceID))

            For Each BillDetail In Bill.BillDetails
                ' There is no comment fallback here, so a bill detail with an empty or non-numeric
                ' MetaTag throws after the bill itself has already been queued.
                Me.BillDetailQueue.QueueBillDetail(BillDetail, Integer.Parse(BillDetail.MetaTag), SendMailTransactionBillID)
            Next
        End Sub
        Public Function Run() As Boolean
            Dim sqlHelper As New SQLServerHelper
            Dim sendMailTransaction As New SendMailTransaction
            Dim sql As String = "
INSERT INTO SendMailTransactionBill ([ID],[SendMailTransactionID],[SendMailTransactionInvoiceID],[BillID],
    [AccountID],[AccountType],[Amount],[Comment],
    [DueDate],[TransactionDate],[PostDate],
    [DefaultBankOption],[PayMethod],
    [TermID],[Reference]) VALUES {0};
"
            Dim i As Integer = 0
            For Each Batch As IEnumerable(Of QueueItem) In Me.Queue.Batch(1000)
                Using conn As New SqlConnection(ConnectionString)
                    ' When an invoice link exists it is pre-quoted and placed in the unquoted
                    ' slot; otherwise the bare keyword NULL goes there. The bill's ID is stored in
                    ' the BillID column.
                    Dim batchSql As String = String.Format(sql, String.Join(",", Batch.Select(Function(x) String.Format("(
                        '{0}', '{1}', {2}, {3},
                        {4}, '{5}', {6}, '{7}',
                        '{8}', '{9}', '{10}',
                        '{11}','{12}',
                        {13}, '{14}'
                    )",
            x.SendMailTransactionBillID,
            Me.SendMailTransactionID,
            If(x.SendMailTransactionInvoiceID.HasValue, String.Format("'{0}'", x.SendMailTransactionInvoiceID), "NULL"),
            x.ID,
            x.AccountID,
            sqlHelper.PrepareStringForSQL(x.AccountType),
            x.Amount,
            sqlHelper.PrepareStringForSQL(x.Comment),
            New SqlTypes.SqlDateTime(x.DueDate).ToInvariantSqlString,
            New SqlTypes.SqlDateTime(x.TransactionDate).ToInvariantSqlString,
            New SqlTypes.SqlDateTime(x.PostDate).ToInvariantSqlString,
            sqlHelper.PrepareStringForSQL(x.DefaultBankOption),
            sqlHelper.PrepareStringForSQL(x.PayMethod),
            x.TermID,
            sqlHelper.PrepareStringForSQL(x.Reference)))))
                    conn.Open()
                    Dim cmd As New SqlCommand(batchSql, conn)
                    i += cmd.ExecuteNonQuery
                    conn.Close()
                End Using
            Next

            ' As with invoices, the non-short-circuit And always runs the bill detail queue after
            ' the bills are inserted.
            Return (i = Queue.Count And Me.BillDetailQueue.Run)
        End Function
        ''' <summary>
        ''' Copies the base Bill's fields and adds the transaction-bill ID and the optional invoice
        ''' link.
        ''' </summary>
        Private Class QueueItem
            Inherits Bill
            Public Property SendMailTransactionInvoiceID As Guid?
            Public Property SendMailTransactionBillID As Guid
            Public Sub New(ByVal Bill As Bill,
                           ByVal SendMailTransactionBillID As Guid,
                           ByVal SendMailTransactionInvoiceID As Guid?)
                Me.AccountID = Bill.AccountID
                Me.AccountType = Bill.AccountType
                Me.Amount = Bill.Amount
                Me.Comment = Bill.Comment
                Me.DefaultBankOption = Bill.DefaultBankOption
                Me.DueDate = Bill.DueDate
                Me.ID = Bill.ID
                Me.PayMethod = Bill.PayMethod
                Me.PostDate = Bill.PostDate
                Me.Reference = Bill.Reference
                Me.TermID = Bill.TermID
                Me.TransactionDate = Bill.TransactionDate

                Me.SendMailTransactionBillID = SendMailTransactionBillID
                Me.SendMailTransactionInvoiceID = SendMailTransactionInvoiceID
            End Sub
        End Class
    End Class
    ''' <summary>
    ''' Buffers bill detail lines, each carrying a C2MJobID and its parent
    ''' SendMailTransactionBillID. Its Run is called by SaveBillQueue.Run.
    ''' </summary>
    Public Class SaveBillDetailQueue
        Private Property Queue As List(Of QueueItem)
        Private Property ConnectionString As String
        Public Sub New(ByVal ConnectionString As String)
            Me.ConnectionString = ConnectionString
            Me.Queue = New List(Of QueueItem)
        End Sub
        Public Sub QueueBillDetail(ByVal BillDetail As BillDetail,
                                   ByVal C2MJobID As Integer,
                                   ByVal SendMailTransactionBillID As Guid)
            Me.Queue.Add(New QueueItem(BillDetail, C2MJobID, SendMailTransactionBillID))
        End Sub
        Public Function Run() As Boolean
            Dim sqlHelper As New SQLServerHelper
            Dim sendMailTransaction As New SendMailTransaction
            Dim sql As String = "
INSERT INTO SendMailTransactionBillDetail ([SendMailTransactionBillID],[C2MJobID],[BillDetailID],
    [Amount],[GLAccountID],[Is1099],
    [PropertyID],[Comment],[UnitID]) VALUES {0};
"
            Dim i As Integer = 0
            For Each Batch As IEnumerable(Of QueueItem) In Me.Queue.Batch(1000)
                Using conn As New SqlConnection(ConnectionString)
                    ' Is1099 is converted with CStr and then quoted. A UnitID of -1 is written as
                    ' NULL, matching the charge queue.
                    Dim batchSql As String = String.Format(sql, String.Join(",", Batch.Select(Function(x) String.Format("(
                        '{0}', '{1}', {2},
                        {3}, {4}, '{5}',
                        {6}, '{7}', {8}
                    )",
            x.SendMailTransactionBillID,
            x.C2MJobID,
            x.BillDetailID,
            x.Amount,
            x.GLAccountID,
            sqlHelper.PrepareStringForSQL(CStr(x.Is1099)),
            x.PropertyID,
            sqlHelper.PrepareStringForSQL(x.Comment),
            If(x.UnitID = -1, "NULL", x.UnitID)))))
                    conn.Open()
                    Dim cmd As New SqlCommand(batchSql, conn)
                    i += cmd.ExecuteNonQuery
                    conn.Close()
                End Using
            Next

            ' True only when the number of inserted rows equals the number of queued bill details.
            ' An empty queue returns True.
            Return (i = Queue.Count)
        End Function
        ''' <summary>
        ''' Copies the base BillDetail's fields plus the job and parent bill links used in the
        ''' INSERT.
        ''' </summary>
        Private Class QueueItem
            Inherits BillDetail
            Public Property C2MJobID As Integer
            Public Property SendMailTransactionBillID As Guid
            Public Sub New(ByVal BillDetail As BillDetail,
                           ByVal C2MJobID As Integer,
                           ByVal SendMailTransactionBillID As Guid)
                Me.AccountID = BillDetail.AccountID
                Me.Amount = BillDetail.Amount
                Me.BillDetailID = BillDetail.BillDetailID
                Me.BillID = BillDetail.BillID
                Me.Comment = BillDetail.Comment
                Me.ConcurrencyID = BillDetail.ConcurrencyID
                Me.GLAccountID = BillDetail.GLAccountID
                Me.Is1099 = BillDetail.Is1099
                Me.PropertyID = BillDetail.PropertyID
                Me.UnitID = BillDetail.UnitID

                Me.C2MJobID = C2MJobID
                Me.SendMailTransactionBillID = SendMailTransactionBillID
            End Sub
        End Class
    End Class

End Class
