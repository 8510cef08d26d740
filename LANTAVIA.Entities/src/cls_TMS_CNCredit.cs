/*
 * Data record for a consignment credit: debtor, date, scope, invoice and reason links, customer
 * reference, name, address and contact, subtotal, tax and total, status and audit fields, plus an
 * array of credit lines and a debtor object.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_CNCredit
    {
        public Int64 ID { get; set; }
        public String ConsignCreditNo { get; set; } = "";
        public Int64 DebtorID { get; set; }
        public DateTime CreditDate { get; set; }
        public Int64 CreditScopeID { get; set; }
        public Int64 CreditInvoiceID { get; set; }
        public Int64 ConsignmentID { get; set; }
        public Int64 CreditReasonID { get; set; }
        public String CustomerReference { get; set; } = "";
        public String Notes { get; set; } = "";
        /// <summary>
        /// Totals are decimal while the credit lines carry double amounts, so summing lines into
        /// these needs a conversion.
        /// </summary>
        public Decimal SubTotal { get; set; }
        public Decimal Tax { get; set; }
        public Decimal Total { get; set; }
        public Int64 StatusID { get; set; }
        public String Reference { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public Int64 LastUserID { get; set; }
        public Int64 EnteredByUserID { get; set; }
        public DateTime WhenCreated { get; set; }
        public Int64 InvoiceID { get; set; }
        public int CustomerManAddress { get; set; }
        public String CustomerName { get; set; } = "";
        public String CustomerAddress { get; set; } = "";
        public String CustomerContactName { get; set; } = "";
        /// <summary>
        /// No initializer, so this array is null until assigned.
        /// </summary>
        public cls_TMS_CNCreditLine[] CreditLines { get; set; }
        /// <summary>
        /// A new, empty cls_Debtor is created with every instance, so Debtor is not null by
        /// default.
        /// </summary>
        public cls_Debtor Debtor { get; set; } = new cls_Debtor();
    }
}
