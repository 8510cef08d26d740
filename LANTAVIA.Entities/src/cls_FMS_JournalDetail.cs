/*
 * Holds one GL journal line, linked to its journal through JournalHeaderID and numbered within it
 * by JournalLineNo.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL journal line (FMS_JournalDetail table).
    /// </summary>
    public class cls_FMS_JournalDetail
    {
        public long ID { get; set; }
        /// <summary>
        /// Amount and ExchangeRate are decimal but EnteredAmount is double, so working out one from
        /// the other needs an explicit cast.
        /// </summary>
        public decimal Amount { get; set; }
        public long BASCategoryID { get; set; }
        public long CurrencyID { get; set; }
        public string Description { get; set; } = "";
        public double EnteredAmount { get; set; }
        public decimal ExchangeRate { get; set; }
        public long GL_AccountID { get; set; }
        public long GL_LocationID { get; set; }
        public YesNoType IsReconciled { get; set; }
        public long JournalHeaderID { get; set; }
        public long JournalLineNo { get; set; }
        public long ParentJournalID { get; set; }
    }
}
