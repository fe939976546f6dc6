using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace EvreRel
{
    /// <summary>
    /// Override the RenriBex.SendMailTransaction to add the fields stored in Microsoft SQL Server.
    /// </summary>
    public class SendMailTransaction : RenriBex.SendMailTransaction
    {
        /// <summary>
        /// Add the SendMailTransaction ID field.
        /// </summary>
        public Guid ID { get; set; }
        /// <summary>
        /// Add the parent SendMail ID field.
        /// </summary>
        public Guid SendMailID { get; set; }
        /// <summary>
        /// Add the Send Mail Transaction Type field.
        /// </summary>
        public int SendMailtransactionType { get; set; }
        /// <summary>
        /// Add the CreatedOn field.
        /// </summary>
        public DateTime CreatedOn { get; set; }
        /// <summary>
        /// Add the list of child SendMailTransactionInvoices.
        /// </summary>
        public List<SendMailTransactionInvoice> SendMailTransactionInvoices { get; set; }
    }

    /// <summary>
    /// Add the SendMailTransactionInvoice as a child to be saved in the queue when the SendMail request is processed.
    /// </summary>
    public class SendMailTransactionInvoice
    {
        /// <summary>
        /// Add the SendMailTransactionInvoice ID field.
        /// </summary>
        public Guid ID { get; set; }
        /// <summary>
        /// Add the parent SendMailTransaction ID field.
        /// </summary>
        public Guid SendMailTransactionID { get; set; }
        /// <summary>
        /// Add the InvoiceID field.
        /// </summary>
        public int InvoiceID { get; set; }
        /// <summary>
        /// Add the PropertyID field.
        /// </summary>
        public int PropertyID { get; set; }
        /// <summary>
        /// Add the AccountID field.
        /// </summary>
        public int AccountID { get; set; }
        /// <summary>
        /// Add the Comment field.
        /// </summary>
        public string Comment { get; set; }
        /// <summary>
        /// Add the DueDate field.
        /// </summary>
        public DateTime DueDate { get; set; }
        /// <summary>
        /// Add the InvoiceDate field.
        /// </summary>
        public DateTime InvoiceDate { get; set; }
        /// <summary>
        /// Add the TermID field.
        /// </summary>
        public int TermID { get; set; }
        /// <summary>
        /// Add the SubTotal field.
        /// </summary>
        public decimal SubTotal { get; set; }
        /// <summary>
        /// Add the TotalAmount field.
        /// </summary>
        public decimal TotalAmount { get; set; }
        /// <summary>
        /// Add the CreatedOn field.
        /// </summary>
        public DateTime CreatedOn { get; set; }
        /// <summary>
        /// Add the Processed field.
        /// </summary>
        public bool Processed { get; set; }
        /// <summary>
        /// Add the list of SendMailTransactionInvoiceDetails as children.
        /// </summary>
        public List<SendMailTransactionInvoiceDetail> SendMailTransactionInvoiceDetails { get; set; }
    }

    /// <summary>
    /// Add the SendMailTransactionInvoiceDetail as a child, which will be entered after the SendMail request has been processed.
    /// </summary>
    public class SendMailTransactionInvoiceDetail
    {
        /// <summary>
        /// Add the parent SendMailTransactionInvoice ID.
        /// </summary>
        public Guid SendMailTransactionInvoiceID { get; set; }
        /// <summary>
        /// Add the C2MJobID field.
        /// </summary>
        public int C2MJobID { get; set; }
        /// <summary>
        /// Add the InvoiceDetailID field.
        /// </summary>
        public int InvoiceDetailID { get; set; }
        /// <summary>
        /// Add the PropertyID field.
        /// </summary>
        public int PropertyID { get; set; }
        /// <summary>
        /// Add the UnitID field.
        /// </summary>
        public int UnitID { get; set; }
        /// <summary>
        /// Add the AccountID field.
        /// </summary>
        public int AccountID { get; set; }
        /// <summary>
        /// Add the Comment field.
        /// </summary>
        public string Comment { get; set; }
        /// <summary>
        /// Add the InventoryItemID field.
        /// </summary>
        public int InventoryItemID { get; set; }
        /// <summary>
        /// Add the ChargeTypeID field.
        /// </summary>
        public int ChargeTypeID { get; set; }
        /// <summary>
        /// Add the Quantity field.
        /// </summary>
        public int Quantity { get; set; }
        /// <summary>
        /// Add the UnitCost field.
        /// </summary>
        public decimal UnitCost { get; set; }

        /// <summary>
        /// Gets SendMailTransactionInvoice details for pending client mail communications from the specified database.
        /// </summary>
        /// <remarks>An invoice is determined to be pending if: <br/>
        /// - The SendMailTransactionInvoice type is an invoice and it has not been processed. <br/>
        /// - The created on date is before the filter date.<br/>
        /// - It belongs to the specified client.
        /// </remarks>  
        /// <param name="connectionString">The connection string used to establish a database connection.</param>
        /// <param name="clientID">The unique identifier of the client for which to retrieve pending mail details.</param>
        /// <param name="BeforeDate">Only Send Mail Transaction Invoice Detail records created before this date will be returned.</param>
        /// <returns>A list of PendingSendMailTransactionInvoiceDetail objects representing the pending mail details for the
        /// specified client.</returns>
        public List<PendingSendMailTransactionInvoiceDetail> GetPendingSendMailInvoiceTransactionDetailsForClient(string connectionString, int clientID, DateOnly BeforeDate)
        {
            // The helper only supplies the connection; the command, parameters and reader are
            // created and disposed here.
            RenriBex.SQLServerHelper helper = new RenriBex.SQLServerHelper();
            // The batch runs in three steps on one connection, because the table variables exist
            // only for the duration of the batch. First, the unprocessed invoice transactions for
            // the client are narrowed to their SendMail rows. Second, each SendMail's JSON Request
            // is expanded into one row per element of its "recipients" array. Third, those
            // recipients are joined to jobs and their cost lines. The SendMailID primary key on
            // @SendMailFiltered allows one row per SendMail, so the insert fails if a single
            // SendMail has more than one matching transaction invoice. A SendMail whose Request
            // has no recipients, or a recipient with no C2MJob, yields no rows. The date filter
            // uses SM.CreatedOn and is strictly less than @beforeDate, so records created on
            // BeforeDate itself are excluded.
            string pendingSendMailMessagesSQL = @"
                Declare @SendMailFiltered Table (SendMailID uniqueidentifier Primary key clustered, SendMailTransactionInvoiceID uniqueidentifier, LocationID int);

                insert into @SendMailFiltered
                select
	                SM.ID,
	                SMTI.ID,
	                SM.LocationID
                from SendMail SM
	                inner join SendMailTransaction SMT on SMT.SendMailID = SM.ID
	                inner join SendMailTransactionType SMTT on SMT.SendMailTransactionTypeID = SMTT.ID
	                inner join SendMailTransactionInvoice SMTI on SMT.ID = SMTI.SendMailTransactionID
                where SMT.SendMailTransactionTypeID = 4
	                and SM.ClientID = @clientID
	                and SMTI.Processed = 0
	                and SM.CreatedOn < @beforeDate
                order by
	                SM.ID;

                Declare @Recipients Table (SendMailID UniqueIdentifier, SendMailTransactionInvoiceID uniqueidentifier, LocationID int, RecipientID UniqueIdentifier, PropertyID int, Property NVarchar(255), CostCode NVarchar(255));
                Insert Into @Recipients
                Select
	                iSMF.SendMailID,
	                iSMF.SendMailTransactionInvoiceID,
	                iSMF.LocationID,
	                iSMRQR.RecipientID As RecipientID,
	                iSMRQR.PropertyID as PropertyID,
	                iSMRQR.Property as Property,
	                iSMRQR.CostCode As CostCode
                From @SendMailFiltered iSMF
	                Inner Join SendMail SM On SM.ID = iSMF.SendMailID
	                CROSS APPLY OPENJSON(SM.[Request],'$')
	                WITH (
	                Recipients NVarchar(max) '$.recipients' AS JSON
	                ) AS iSMRQ
	                CROSS APPLY OPENJSON(iSMRQ.Recipients,'$')
	                WITH (
	                RecipientID UniqueIdentifier '$.recipientID',
	                PropertyID int '$.propertyID',
	                Property NVarchar(255) '$.property',
	                CostCode NVarchar(255) '$.costCode'
	                ) AS iSMRQR;

                select
	                R.SendMailID,
	                R.SendMailTransactionInvoiceID,
	                R.LocationID,
                    R.PropertyID,
	                R.Property,
                    R.CostCode,
	                SMTID.Quantity,
	                SMTID.UnitCost
                from
	                @Recipients R
	                inner join C2MJob J on J.RecipientID = R.RecipientID
	                inner join SendMailTransactionInvoiceDetail SMTID on SMTID.C2MJobID = J.C2MJobID;
                    ";
            // The list is returned empty, never null, when nothing is pending.
            List<PendingSendMailTransactionInvoiceDetail> pendingDetails = new List<PendingSendMailTransactionInvoiceDetail>();
            using (var con = helper.GetConnection(connectionString))
            {
                con.Open();
                using (var command = new Microsoft.Data.SqlClient.SqlCommand(pendingSendMailMessagesSQL, con))
                {
                    // Parameters are bound rather than concatenated into the SQL text. @beforeDate
                    // carries a DateOnly, so the comparison cuts off at midnight at the start of
                    // that day.
                    command.Parameters.AddWithValue("@clientID", clientID);
                    command.Parameters.AddWithValue("@beforeDate", BeforeDate);
                    using (var reader = command.ExecuteReader())
                    {
                        // Columns are read by ordinal, so any change to the final SELECT's column
                        // order must be mirrored in the reads below. Only Property and CostCode
                        // are null-checked and fall back to an empty string. A recipient with no
                        // propertyID in its JSON, or a detail row with a null Quantity or
                        // UnitCost, makes the typed getters throw and abandons the whole read.
                        while (reader.Read())
                        {
                            // One row is produced per recipient and cost line pair, so a SendMail
                            // with two recipients, each with a job that has three detail lines,
                            // yields six entries.
                            pendingDetails.Add(new PendingSendMailTransactionInvoiceDetail()
                            {
                                SendMailID = reader.GetGuid(0),
                                SendMailTransactionInvoiceID = reader.GetGuid(1),
                                LocationID = reader.GetInt32(2),
                                PropertyID = reader.GetInt32(3),
                                Property = !reader.IsDBNull(4) ? reader.GetString(4) : string.Empty,
                                CostCode = !reader.IsDBNull(5) ? reader.GetString(5) : string.Empty,
                                Quantity = reader.GetInt32(6),
                                UnitCost = reader.GetDecimal(7)
                            });
                        }
                    }
                }
            }
            // No transaction or update is issued here, so Processed stays 0. Calling this again
            // returns the same rows until the records are marked processed elsewhere.
            return pendingDetails;
        }
    
        /// <summary>
        /// Represents a pending send mail transaction invoice detail.
        /// </summary>
        public class PendingSendMailTransactionInvoiceDetail
        {
            /// <summary>
            /// Gets or sets the unique identifier for the send mail transaction.
            /// </summary>
            public Guid SendMailID { get; set; }
            /// <summary>
            /// Gets or sets the unique identifier for the send mail transaction invoice.
            /// </summary>
            public Guid SendMailTransactionInvoiceID { get; set; }
            /// <summary>
            /// Gets or sets the unique identifier for the location where the mail is to be sent.
            /// </summary>
            public int LocationID { get; set; }
            /// <summary>
            /// Gets or sets the unique identifier for the property associated with the send mail transaction invoice detail.
            /// </summary>
            public int PropertyID { get; set; }
            /// <summary>
            /// Gets or sets the property name to which the send mail transaction invoice detail being processed applies.
            /// </summary>
            public string Property { get; set; }
            /// <summary>
            /// Gets or sets the cost code to associate with the send mail transaction invoice detail.
            /// </summary>
            public string CostCode { get; set; }
            /// <summary>
            /// Gets or sets the quantity of items to be invoiced.
            /// </summary>
            public int Quantity { get; set; }
            /// <summary>
            /// Gets or sets the unit cost for each unit.
            /// </summary>
            public decimal UnitCost { get; set; }
        }
    }
}
