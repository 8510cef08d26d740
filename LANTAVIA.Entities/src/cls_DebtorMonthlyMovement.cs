/*
 * Holds one debtor's month-to-date totals for a single GL period and currency as decimal amounts,
 * one for each kind of movement.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Month-to-date totals of a debtor for one GL period (FMS_DebtorMonthlyMovement table).
    /// </summary>
    public class cls_DebtorMonthlyMovement
    {
        public long ID { get; set; }
        public long CurrencyID { get; set; }
        public long DebtorID { get; set; }
        public long GLPeriodID { get; set; }
        /// <summary>
        /// Every total starts at 0. None is computed from the others here, and this class does not
        /// check that only one row exists per debtor, period and currency.
        /// </summary>
        public decimal MTDAdjustments { get; set; }
        public decimal MTDCredits { get; set; }
        public decimal MTDInvoices { get; set; }
        public decimal MTDJournals { get; set; }
        public decimal MTDReceipts { get; set; }
        public decimal MTDSales { get; set; }
        public decimal MTDSettlementDiscounts { get; set; }
        public decimal MTDWithholdingTax { get; set; }
    }
}
