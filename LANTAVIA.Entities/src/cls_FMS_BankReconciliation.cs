/*
 * Holds the header of one bank reconciliation: the bank and GL accounts, statement and
 * reconciliation numbers and dates, balances, deposit and withdrawal totals, status, and who
 * created and last changed it.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Bank reconciliation header (FMS_BankReconciliation table).
    /// </summary>
    public class cls_FMS_BankReconciliation
    {
        public long ID { get; set; }
        public long BankAccountID { get; set; }
        /// <summary>
        /// These totals and balances are double and set independently; this class does not compute
        /// ClosingBalance from OpeningBalance, deposits and withdrawals.
        /// </summary>
        public double BankDeposits { get; set; }
        public double BankWithdrawals { get; set; }
        public double ClosingBalance { get; set; }
        public long CreatedByUserID { get; set; }
        public DateTime CreatedDate { get; set; }
        public string FolioNo { get; set; } = "";
        public long GLAccountID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedByUserID { get; set; }
        public double OpeningBalance { get; set; }
        public DateTime OpeningDate { get; set; }
        public string ReconciliationNo { get; set; } = "";
        public DateTime StatementDate { get; set; }
        public string StatementNo { get; set; } = "";
        public long StatusID { get; set; }
    }
}
