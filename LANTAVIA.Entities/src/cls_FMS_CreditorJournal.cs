/*
 * Carries one creditor journal together with its distribution lines and a creditor object, so the
 * whole journal can be passed around as one value. A new instance starts with an empty
 * distribution array and a fresh cls_Creditor rather than null.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Creditor journal (FMS_CreditorJournal table) with its distributions.
    /// </summary>
    public class cls_FMS_CreditorJournal
    {
        public long ID { get; set; }
        public double Amount { get; set; }
        public long CreditorID { get; set; }
        public long CurrencyID { get; set; }
        public DateTime DueDate { get; set; }
        public double ExchangeRate { get; set; }
        public long GLPeriodID { get; set; }
        public long InvoiceID { get; set; }
        public YesNoType IsDistributed { get; set; }
        public DateTime JournalDate { get; set; }
        /// <summary>
        /// Each line points back through CreditorJournalID on cls_FMS_CreditorJournalDist, and
        /// nothing here checks that the value matches ID.
        /// </summary>
        public cls_FMS_CreditorJournalDist[] JournalDistributions { get; set; } = Array.Empty<cls_FMS_CreditorJournalDist>();
        public string JournalNo { get; set; } = "";
        public YesNoType JournalUpdated { get; set; }
        public long ReasonID { get; set; }
        public string Reference { get; set; } = "";
        public long StatusID { get; set; }
        public cls_Creditor _Creditor { get; set; } = new cls_Creditor();
    }
}
