/*
 * Plain data holder for a creditor's year-to-date totals; every amount is decimal and starts at
 * zero. Nothing here derives CurrentBalance from the YTD members, so it holds whatever value is
 * stored or set.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Year-to-date totals of a creditor for one GL year (FMS_CreditorYearlyMovement table).
    /// </summary>
    public class cls_CreditorYearlyMovement
    {
        public long ID { get; set; }
        public long CreditorID { get; set; }
        public long CurrencyID { get; set; }
        public decimal CurrentBalance { get; set; }
        public long GLYearID { get; set; }
        public decimal YTDAdjustments { get; set; }
        public decimal YTDCredits { get; set; }
        public decimal YTDInvoices { get; set; }
        public decimal YTDJournals { get; set; }
        public decimal YTDReceipts { get; set; }
        public decimal YTDWithholdingTax { get; set; }
    }
}
