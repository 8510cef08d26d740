/*
 * Plain data holder for one creditor ledger transaction, and it has no ID member. Its amounts are
 * double, while the creditor movement classes use decimal, so sums of these values can carry
 * binary rounding error.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Creditor ledger transaction.
    /// </summary>
    public class cls_CreditorTransaction
    {
        public YesNoType AutoAllocation { get; set; }
        public double ClosingBalanceAmount { get; set; }
        public long CreditorID { get; set; }
        public long CurrencyID { get; set; }
        public long DocumentReferenceID { get; set; }
        public long DocumentTypeID { get; set; }
        public DateTime DueDate { get; set; }
        public long GLPeriodID { get; set; }
        /// <summary>
        /// This is a second period, separate from GLPeriodID, and it reads zero until it is set.
        /// </summary>
        public long GLPeriodID_FullyPaid_Allocated { get; set; }
        public YesNoType IsReversed { get; set; }
        public double OpeningBalanceAmount { get; set; }
        public double OriginalAmount { get; set; }
        public DateTime OriginalDate { get; set; }
        public long PaymentReferenceID { get; set; }
        public long PaymentTypeID { get; set; }
        public DateTime RecordDate { get; set; }
        public double TransactionAmount { get; set; }
        public long TransactionTypeID { get; set; }
    }
}
