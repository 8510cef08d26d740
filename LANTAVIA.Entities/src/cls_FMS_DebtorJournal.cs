/*
 * Carries one debtor journal with its distribution lines and debtor object, in the same shape as
 * the creditor journal; the array and cls_Debtor start as empty instances rather than null.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Debtor journal (FMS_DebtorJournal table) with its distributions.
    /// </summary>
    public class cls_FMS_DebtorJournal
    {
        public long ID { get; set; }
        public double Amount { get; set; }
        public long CurrencyID { get; set; }
        public long DebtorID { get; set; }
        public DateTime DueDate { get; set; }
        public double ExchangeRate { get; set; }
        public long GLPeriodID { get; set; }
        public long InvoiceID { get; set; }
        public YesNoType IsDistributed { get; set; }
        public DateTime JournalDate { get; set; }
        public cls_FMS_DebtorJournalDist[] JournalDistributions { get; set; } = Array.Empty<cls_FMS_DebtorJournalDist>();
        public string JournalNo { get; set; } = "";
        /// <summary>
        /// JournalUpdated is a long here but a YesNoType on cls_FMS_CreditorJournal, so a value
        /// cannot be assigned across without a cast.
        /// </summary>
        public long JournalUpdated { get; set; }
        public long ReasonID { get; set; }
        public string Reference { get; set; } = "";
        public long StatusID { get; set; }
        public cls_Debtor _Debtor { get; set; } = new cls_Debtor();
    }
}
