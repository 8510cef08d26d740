/*
 * Holds one GL distribution line built for a journal, tying an amount to account, location, period
 * and a document given by type and ID; JournalHeaderID links it to its journal.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL distribution line built for a journal.
    /// </summary>
    public class cls_FMS_DistributionDetail
    {
        public long ID { get; set; }
        public decimal Amount { get; set; }
        public long CurrencyID { get; set; }
        public DateTime DocumentDate { get; set; }
        public long DocumentRefID { get; set; }
        public long DocumentTypeID { get; set; }
        public double ExchangeRate { get; set; }
        public long GL_AccountID { get; set; }
        public long GL_LocationID { get; set; }
        public long GL_PeriodID { get; set; }
        public long JournalHeaderID { get; set; }
    }
}
