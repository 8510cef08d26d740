/*
 * Holds one GL distribution line of an invoice, linked to its header through InvoiceHeaderID.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL distribution line of an invoice (FMS_InvoiceDistribution table).
    /// </summary>
    public class cls_FMS_InvoiceDistribution
    {
        public long ID { get; set; }
        public double Amount { get; set; }
        public long CurrencyID { get; set; }
        /// <summary>
        /// This is a separate property from CurrencyID, so setting one leaves the other unchanged.
        /// </summary>
        public long _CurrencyID { get; set; }
        public string Description { get; set; } = "";
        public double ForeignAmount { get; set; }
        public long GL_AccountID { get; set; }
        public long GL_LocationID { get; set; }
        public long InvoiceHeaderID { get; set; }
    }
}
