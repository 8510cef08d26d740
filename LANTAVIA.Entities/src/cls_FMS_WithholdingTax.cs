/*
 * One withholding tax line, tied to an invoice and to a payment or receipt through RefID and
 * RefType.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Withholding tax line of a payment or receipt (FMS_WithholdingTax table).
    /// </summary>
    public class cls_FMS_WithholdingTax
    {
        public long ID { get; set; }
        public long InvoiceID { get; set; }
        /// <summary>
        /// PaymentAmount is decimal while WTAmount and TaxRate are double, so computing one from
        /// the others needs explicit casts.
        /// </summary>
        public decimal PaymentAmount { get; set; }
        public long RefID { get; set; }
        public eWTReferenceType RefType { get; set; }
        public long TaxID { get; set; }
        public double TaxRate { get; set; }
        public double WTAmount { get; set; }
        public string _TaxCode { get; set; } = "";
        public string _TaxDesc { get; set; } = "";
    }
}
