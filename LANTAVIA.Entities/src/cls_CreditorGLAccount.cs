using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL account and location a creditor posts to (CreditorGLAccount table).
    /// </summary>
    public class cls_CreditorGLAccount
    {
        public long ID { get; set; }
        public long CreditorID { get; set; }
        public long GLAccountID { get; set; }
        public long GLLocationID { get; set; }
        public string _GLAccount { get; set; } = "";
        public string _GLAccountName { get; set; } = "";
        public string _GLLocation { get; set; } = "";
        public string _GLLocationName { get; set; } = "";
    }
}
