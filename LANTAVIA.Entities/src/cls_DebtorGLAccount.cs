using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL account and location a debtor posts to (DebtorGLAccount table).
    /// </summary>
    public class cls_DebtorGLAccount
    {
        public long ID { get; set; }
        public long DebtorID { get; set; }
        public long GLAccountID { get; set; }
        public long GLLocationID { get; set; }
    }
}
