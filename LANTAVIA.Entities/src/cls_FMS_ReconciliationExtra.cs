/*
 * Carries one extra bank line of a reconciliation as settable properties with no behaviour.
 * BankReconciliationID ties it to its reconciliation, and the GL account, location, period and BAS
 * category IDs hold its coding.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Extra bank line entered during a reconciliation (FMS_ReconciliationExtra table).
    /// </summary>
    public class cls_FMS_ReconciliationExtra
    {
        public long ID { get; set; }
        public string ABN { get; set; } = "";
        public double Amount { get; set; }
        public long BankAccountID { get; set; }
        public long BankReconciliationID { get; set; }
        public long BAS_CategoryID { get; set; }
        public double BasGSTFreeAmount { get; set; }
        public string CompBranch { get; set; } = "";
        public string Description { get; set; } = "";
        public string DocNumber { get; set; } = "";
        public long GLAccountID { get; set; }
        public long GLLocationID { get; set; }
        public long GLPeriodID { get; set; }
        /// <summary>
        /// ReconciliatedFlag is not initialised, so a new instance holds the YesNoType member whose
        /// value is 0.
        /// </summary>
        public YesNoType ReconciliatedFlag { get; set; }
        public string RefCode { get; set; } = "";
        public string RefName { get; set; } = "";
        public long StatusID { get; set; }
        public double TaxAmount { get; set; }
        public double TaxRate { get; set; }
        /// <summary>
        /// TranDate stays DateTime.MinValue until it is set.
        /// </summary>
        public DateTime TranDate { get; set; }
        public long TypeID { get; set; }
    }
}
