using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Month-to-date totals of a creditor for one GL period (FMS_CreditorMonthlyMovement table).
    /// </summary>
    public class cls_CreditorMonthlyMovement
    {
        public long ID { get; set; }
        public long CreditorID { get; set; }
        public long CurrencyID { get; set; }
        public long GLPeriodID { get; set; }
        public decimal MTDAdjustments { get; set; }
        public decimal MTDCredits { get; set; }
        public decimal MTDInvoices { get; set; }
        public decimal MTDJournals { get; set; }
        public decimal MTDPayments { get; set; }
        public decimal MTDWithholdingTax { get; set; }
    }
}
