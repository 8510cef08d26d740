using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// A subcontractor linked to a debtor (DebtorSubcontractor table).
    /// </summary>
    public class cls_DebtorSubcontractor
    {
        public long ID { get; set; }
        public long DebtorID { get; set; }
        public long SubcontractorID { get; set; }
    }
}
