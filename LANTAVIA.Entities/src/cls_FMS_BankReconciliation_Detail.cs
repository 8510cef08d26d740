using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Transaction ticked in a bank reconciliation (FMS_BankReconciliation_Detail table).
    /// </summary>
    public class cls_FMS_BankReconciliation_Detail
    {
        public long ID { get; set; }
        public long BankReconciliationID { get; set; }
        public long ReferenceID { get; set; }
        public long ReferenceTypeID { get; set; }
        public DateTime StatementDate { get; set; }
    }
}
