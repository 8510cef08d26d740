/*
 * Holds one GL distribution line of a creditor invoice as plain properties with no logic, linked
 * back to its invoice through CreditorInvoiceID.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL distribution line of a creditor invoice (FMS_CreditorInvoiceDist table).
    /// </summary>
    public class cls_FMS_CreditorInvoiceDist
    {
        public long ID { get; set; }
        /// <summary>
        /// Amount is decimal while ForeignAmount and TaxInclAmount are double, so arithmetic that
        /// mixes them needs an explicit cast.
        /// </summary>
        public decimal Amount { get; set; }
        public long CreditorInvoiceID { get; set; }
        public long CurrencyID { get; set; }
        public string Description { get; set; } = "";
        public double ForeignAmount { get; set; }
        public long GL_AccountID { get; set; }
        public long GL_LocationID { get; set; }
        public long TaxID { get; set; }
        public double TaxInclAmount { get; set; }
        public string _GLAccountName { get; set; } = "";
        public string _GLAccountNo { get; set; } = "";
        public string _GLLocation { get; set; } = "";
        public string _TaxCode { get; set; } = "";
    }
}
