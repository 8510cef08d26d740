/*
 * Holds one debtor ledger entry: its amounts, dates, GL periods, the document and payment it
 * refers to by ID, and statement and reversal flags. Every value is a plain settable property, and
 * nothing here computes a balance.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Debtor ledger transaction (FMS_DebtorTransaction table).
    /// </summary>
    public class cls_DebtorTransaction
    {
        public long ID { get; set; }
        public YesNoType AutoAllocation { get; set; }
        /// <summary>
        /// The opening and closing balances are decimal, while OriginalAmount and TransactionAmount
        /// are double. Arithmetic between them needs an explicit cast, and double values can carry
        /// binary rounding, for example 0.1 + 0.2 giving 0.30000000000000004.
        /// </summary>
        public decimal ClosingBalanceAmount { get; set; }
        public long CurrencyID { get; set; }
        public long DebtorID { get; set; }
        public long DocumentReferenceID { get; set; }
        public long DocumentTypeID { get; set; }
        /// <summary>
        /// Unset dates here hold DateTime.MinValue, not null.
        /// </summary>
        public DateTime DueDate { get; set; }
        public long GLPeriodID { get; set; }
        public long GLPeriodID_FullyPaid_Allocated { get; set; }
        public YesNoType HideOnStatement { get; set; }
        public YesNoType IsReversed { get; set; }
        public string Notes { get; set; } = "";
        public decimal OpeningBalanceAmount { get; set; }
        public double OriginalAmount { get; set; }
        public DateTime OriginalDate { get; set; }
        public long PaymentReferenceID { get; set; }
        public long PaymentTypeID { get; set; }
        public DateTime RecordDate { get; set; }
        public long ShownOnStatement { get; set; }
        public double TransactionAmount { get; set; }
        public DateTime TransactionDate { get; set; }
        public long TransactionTypeID { get; set; }
    }
}
