/*
 * Models a send-mail transaction as a tree: each transaction holds invoices, and each invoice
 * holds detail lines. Children point back to their parent through its Guid, in
 * SendMailTransactionID or SendMailTransactionInvoiceID. The detail class can also load a client's
 * pending detail rows from SQL Server through a stored procedure. It returns them as flat
 * PendingSendMailTransactionInvoiceDetail records that carry the SendMailID next to the invoice
 * Guid.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace EvreRel
{
    /// <summary>
    /// Extends RenriBex.SendMailTransaction with Guid keys, a type code and the list of child
    /// invoices.
    /// </summary>
    public class SendMailTransaction : RenriBex.SendMailTransaction
    {
        public Guid ID { get; set; }
        public Guid SendMailID { get; set; }
        public int SendMailtransactionType { get; set; }
        public DateTime CreatedOn { get; set; }
        /// <summary>
        /// Stays null until a caller assigns it, since no code here creates the list.
        /// </summary>
        public List<SendMailTransactionInvoice> SendMailTransactionInvoices { get; set; }
    }

    public class SendMailTransactionInvoice
    {
        public Guid ID { get; set; }
        public Guid SendMailTransactionID { get; set; }
        public int InvoiceID { get; set; }
        public int PropertyID { get; set; }
        public int AccountID { get; set; }
        public string Comment { get; set; }
        public DateTime DueDate { get; set; }
        public DateTime InvoiceDate { get; set; }
        public int TermID { get; set; }
        public decimal SubTotal { get; set; }
        public decimal TotalAmount { get; set; }
        public DateTime CreatedOn { get; set; }
        public Boolean Processed { get; set; }
        public List<SendMailTransactionInvoiceDetail> SendMailTransactionInvoiceDetails { get; set; }
    }

    public class SendMailTransactionInvoiceDetail
    {
        /// <summary>
        /// Holds the ID of the owning SendMailTransactionInvoice.
        /// </summary>
        public Guid SendMailTransactionInvoiceID { get; set; }
        public int C2MJobID { get; set; }
        public int InvoiceDetailID { get; set; }
        public int PropertyID { get; set; }
        public int UnitID { get; set; }
        public int AccountID { get; set; }
        public string Comment { get; set; }
        public int InventoryItemID { get; set; }
        public int ChargeTypeID { get; set; }
        public int Quantity { get; set; }
        public decimal UnitCost { get; set; }

        /// <summary>
        /// One flat row from the pending-details query.
        /// </summary>
        public class PendingSendMailTransactionInvoiceDetail
        {
            public Guid SendMailID { get; set; }
            public Guid SendMailTransactionInvoiceID { get; set; }
            public int LocationID { get; set; }
            public int PropertyID { get; set; }
            public string Property { get; set; }
            public string CostCode { get; set; }
            public int Quantity { get; set; }
            public decimal UnitCost { get; set; }
        }

        /// <summary>
        /// Reads no state of the instance it is called on. It opens its own connection, runs the
        /// procedure and reads columns by ordinal 0 to 7, so the procedure's column order and types
        /// must match the initializer below. A query with no rows yields an empty list.
        /// </summary>
        public List<PendingSendMailTransactionInvoiceDetail> GetPendingSendMailInvoiceTransactionDetailsForClient(string connectionString, int clientID, DateOnly BeforeDate)
        {
            string sp;
            SqlCommand cmd;
            SqlDataReader dr;
            SqlConnection conn;
            List<PendingSendMailTransactionInvoiceDetail> ret;

            ret = new List<PendingSendMailTransactionInvoiceDetail>();
            sp = "sp_GetPendingSendMailInvoiceTransactionDetails";
            conn = new SqlConnection(connectionString);
            conn.Open();
            cmd = new SqlCommand(sp, conn);
            cmd.CommandType = System.Data.CommandType.StoredProcedure;
            cmd.Parameters.AddWithValue("@pClientID", clientID);
            // The date goes to the procedure as text in the shared RenriBex query format, not as a
            // date parameter.
            cmd.Parameters.AddWithValue("@pBeforeDate", BeforeDate.ToString(RenriBex.Shared.SQLQUERY_DATEFORMAT));
            dr = cmd.ExecuteReader();
            while (dr.Read())
            {
                // SqlDataReader Get calls throw on a database NULL, so all eight columns must be
                // non-null in every row.
                ret.Add(new PendingSendMailTransactionInvoiceDetail
                {
                    SendMailTransactionInvoiceID = dr.GetGuid(0),
                    LocationID = dr.GetInt32(1),
                    PropertyID = dr.GetInt32(2),
                    Property = dr.GetString(3),
                    CostCode = dr.GetString(4),
                    Quantity = dr.GetInt32(5),
                    UnitCost = dr.GetDecimal(6),
                    SendMailID = dr.GetGuid(7)
                });
            }
            conn.Close();

            return ret;
        }
    }
}
