/*
 * Holds year-to-date totals for one debtor in one GL year and currency, covering credits,
 * invoices, journals, receipts, discounts, sales, adjustments and withholding tax, plus a current
 * balance.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Year-to-date totals of an account for one year.
    /// </summary>
    public class cls_YearlyMovement
    {
        public long ID { get; set; }
        public long DebtorID { get; set; }
        public long GLYearID { get; set; }
        public long CurrencyID { get; set; }
        public decimal YTDCredits { get; set; }
        public decimal YTDInvoices { get; set; }
        public decimal YTDJournals { get; set; }
        public decimal YTDReceipts { get; set; }
        public decimal YTDSettlementDiscounts { get; set; }
        public decimal YTDSales { get; set; }
        public decimal YTDAdjustments { get; set; }
        public decimal YTDWithholdingTax { get; set; }
        /// <summary>
        /// A stored value not computed from the YTD fields in this class, so it changes only when
        /// set.
        /// </summary>
        public decimal CurrentBalance { get; set; }
    }
}
