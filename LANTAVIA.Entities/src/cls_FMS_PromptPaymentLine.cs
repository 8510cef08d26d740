/*
 * Plain data holder for one prompt payment line, linked to its payment through PromptPaymentID.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Line of a prompt payment (FMS_PromptPaymentLine table).
    /// </summary>
    public class cls_FMS_PromptPaymentLine
    {
        public long ID { get; set; }
        public double Amount { get; set; }
        public long BASCategoryID { get; set; }
        public long CategoryID { get; set; }
        public string Description { get; set; } = "";
        /// <summary>
        /// GSTAmount is decimal while Amount is double, so combining the two needs an explicit
        /// cast.
        /// </summary>
        public decimal GSTAmount { get; set; }
        public DateTime InvoiceDate { get; set; }
        public long PromptPaymentID { get; set; }
        public string Reference { get; set; } = "";
    }
}
