/*
 * Pairs one debtor with a delivery method, e-mail type, attachment format and export mailing type,
 * all held as numeric IDs, plus a deletion flag.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// How documents are sent to a debtor (DebtorCommsDetails table).
    /// </summary>
    public class cls_DebtorCommsDetails
    {
        public long ID { get; set; }
        public long AttachFileFormatTypeID { get; set; }
        public long DebtorID { get; set; }
        public long DeliveryMethodID { get; set; }
        public long EmailTypeID { get; set; }
        public long ExportMailingTypeID { get; set; }
        public bool _IsDeleted { get; set; }
        /// <summary>
        /// These strings start as "" and are not derived here from the matching numeric IDs, so
        /// each form is set separately.
        /// </summary>
        public string _SQL_DebtorID { get; set; } = "";
        public string _SQL_DeliveryMethodID { get; set; } = "";
        public string _SQL_EmailTypeID { get; set; } = "";
    }
}
