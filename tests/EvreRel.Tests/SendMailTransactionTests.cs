using System.Text.Json.Nodes;
using static RenriBex.SendMailTransaction;

namespace EvreRel.Tests;

/// <summary>
/// EvreRel's pending client invoices on the SQL Server stand-in (stubs/SqlServer, schema database/schema.sql), over
/// mailings the test stores and invoices it records through RenriBex's own SendMailTransaction code.
/// </summary>
public class SendMailTransactionTests
{
    private const int LocationID = 7;

    private record Recipient(int PropertyID, string Property, string CostCode)
    {
        public Guid RecipientID { get; } = Guid.NewGuid();
        public int C2MJobID { get; } = StandIns.NewId();
    }

    /// <summary>A SendMail of the client whose request names the recipients, with one Click2Mail job each.</summary>
    private static Guid AddSendMail(int clientID, DateTime createdOn, params Recipient[] recipients)
    {
        var id = Guid.NewGuid();
        var request = new JsonObject
        {
            ["recipients"] = new JsonArray(recipients.Select(r => (JsonNode)new JsonObject
            {
                ["recipientID"] = r.RecipientID, ["propertyID"] = r.PropertyID, ["property"] = r.Property, ["costCode"] = r.CostCode,
            }).ToArray()),
        };
        StandIns.SqlExecute("INSERT INTO SendMail (ID, ClientID, LocationID, Request, CreatedOn) VALUES (@p0, @p1, @p2, @p3, @p4)",
            id, clientID, LocationID, request.ToJsonString(), createdOn);
        foreach (var r in recipients)
        {
            StandIns.SqlExecute("INSERT INTO C2MJob (C2MJobID, RecipientID, SendMailID, ClientID) VALUES (@p0, @p1, @p2, @p3)",
                r.C2MJobID, r.RecipientID, id, clientID);
        }
        return id;
    }

    /// <summary>The mailing's invoice as RenriBex records it: a transaction of the type, the invoice, a line per job.</summary>
    private static Guid RecordInvoice(Guid sendMailID, SendMailTransactionType type, params (Recipient Recipient, int Quantity, decimal UnitCost)[] lines)
    {
        var transactionID = new RenriBex.SendMailTransaction().CreateTransaction(StandIns.Sql, type, sendMailID);
        var invoice = new RenriBex.Invoice
        {
            InvoiceID = StandIns.NewId(), PropertyID = 1, AccountID = 2, Comment = "Mailing", TermID = 1,
            InvoiceDate = new DateTime(2024, 6, 10), DueDate = new DateTime(2024, 7, 10),
            SubTotal = lines.Sum(l => l.Quantity * l.UnitCost), TotalAmount = lines.Sum(l => l.Quantity * l.UnitCost),
        };
        invoice.InvoiceDetails.AddRange(lines.Select(l => new RenriBex.InvoiceDetail
        {
            InvoiceDetailID = StandIns.NewId(), PropertyID = l.Recipient.PropertyID, AccountID = 2, Comment = "Letter",
            ChargeTypeID = 3, Quantity = l.Quantity, UnitCost = l.UnitCost, MetaTag = l.Recipient.C2MJobID.ToString(),
        }));
        var invoiceID = Guid.NewGuid();
        var queue = new SaveInvoiceQueue(StandIns.Sql, transactionID);
        queue.QueueInvoice(invoice, invoiceID);
        Assert.True(queue.Run());
        return invoiceID;
    }

    // Pending: an Alvinex client invoice of the client, not processed, of a mailing made before the date; one row per
    // recipient and invoice line. A processed invoice, an owner invoice, a mailing made on the date and another
    // client's mailing are left out.
    [Fact]
    public void GetPendingSendMailInvoiceTransactionDetailsForClient_ListsTheLinesOfUnprocessedClientInvoices()
    {
        var clientID = StandIns.NewId();
        var before = new DateTime(2024, 6, 14, 23, 0, 0);
        Recipient elm = new(101, "Elm Court", "CC-1"), oak = new(102, "Oak Park", null);
        var pending = AddSendMail(clientID, before, elm, oak);
        var pendingInvoice = RecordInvoice(pending, SendMailTransactionType.RentManagerInvoiceAlvinexClient, (elm, 2, 0.85m), (oak, 1, 1.10m));

        Recipient processed = new(103, "Ash", "CC-3"), owner = new(104, "Birch", "CC-4"), late = new(105, "Cedar", "CC-5"), other = new(106, "Fir", "CC-6");
        var processedInvoice = RecordInvoice(AddSendMail(clientID, before, processed), SendMailTransactionType.RentManagerInvoiceAlvinexClient, (processed, 1, 1m));
        StandIns.SqlExecute("UPDATE SendMailTransactionInvoice SET Processed = 1 WHERE ID = @p0", processedInvoice);
        RecordInvoice(AddSendMail(clientID, before, owner), SendMailTransactionType.RentManagerInvoiceOwner, (owner, 1, 1m));
        RecordInvoice(AddSendMail(clientID, new DateTime(2024, 6, 15), late), SendMailTransactionType.RentManagerInvoiceAlvinexClient, (late, 1, 1m));
        RecordInvoice(AddSendMail(StandIns.NewId(), before, other), SendMailTransactionType.RentManagerInvoiceAlvinexClient, (other, 1, 1m));

        var details = new SendMailTransactionInvoiceDetail()
            .GetPendingSendMailInvoiceTransactionDetailsForClient(StandIns.Sql, clientID, new DateOnly(2024, 6, 15));

        Assert.Equal([101, 102], details.Select(d => d.PropertyID).Order());
        Assert.All(details, d =>
        {
            Assert.Equal(pending, d.SendMailID);
            Assert.Equal(pendingInvoice, d.SendMailTransactionInvoiceID);
            Assert.Equal(LocationID, d.LocationID);
        });
        var first = details.Single(d => d.PropertyID == 101);
        Assert.Equal(("Elm Court", "CC-1", 2, 0.85m), (first.Property, first.CostCode, first.Quantity, first.UnitCost));
        var second = details.Single(d => d.PropertyID == 102);
        Assert.Equal(("Oak Park", "", 1, 1.10m), (second.Property, second.CostCode, second.Quantity, second.UnitCost));
    }
}
