/*
 * Links an invoice to the invoice it replaces through InvoiceID and OrigInvoiceID, with the
 * reason, date and user.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Replacement details of an invoice (FMS_ReplacementDetail table).
    /// </summary>
    public class cls_FMS_ReplacementDetail
    {
        public long ID { get; set; }
        public long InvoiceID { get; set; }
        public long OrigInvoiceID { get; set; }
        public YesNoType OrigUpdated { get; set; }
        public long ReasonID { get; set; }
        public DateTime ReplacementDate { get; set; }
        public long UserID { get; set; }
        /// <summary>
        /// The underscore fields hold text next to the IDs above, and each starts as "" rather than
        /// null.
        /// </summary>
        public string _OrigInvoiceNo { get; set; } = "";
        public string _ReasonDesc { get; set; } = "";
        public string _ReplInvoiceNo { get; set; } = "";
    }
}
