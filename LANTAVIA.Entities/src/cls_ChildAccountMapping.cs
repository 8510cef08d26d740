using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Maps a GL account of this company to an account of a child company (ChildAccountMapping table).
    /// </summary>
    public class cls_ChildAccountMapping
    {
        public long ID { get; set; }
        public long AccountID { get; set; }
        public string ChildAccountCode { get; set; } = "";
        public string ChildAccountDesc { get; set; } = "";
        public long ChildAccountID { get; set; }
        public long CompanyChildID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public long _OrigAccountID { get; set; }
    }
}
