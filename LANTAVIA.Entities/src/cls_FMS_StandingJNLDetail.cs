/*
 * One line of a standing journal, joined to its header by JournalHeaderID and numbered within it
 * by JournalLineNo.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Line of a standing journal (FMS_StandingJNLDetail table).
    /// </summary>
    public class cls_FMS_StandingJNLDetail
    {
        public long ID { get; set; }
        public double Amount { get; set; }
        public long CurrencyID { get; set; }
        public string Description { get; set; } = "";
        /// <summary>
        /// ExchangeRate is decimal and Amount is double, so multiplying them needs an explicit
        /// cast.
        /// </summary>
        public decimal ExchangeRate { get; set; }
        public long GL_AccountID { get; set; }
        public long GL_LocationID { get; set; }
        public long JournalHeaderID { get; set; }
        public long JournalLineNo { get; set; }
    }
}
