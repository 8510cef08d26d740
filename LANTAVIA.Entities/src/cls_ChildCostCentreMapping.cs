using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Maps a cost centre of this company to a cost centre of a child company (ChildCostCentreMapping table).
    /// </summary>
    public class cls_ChildCostCentreMapping
    {
        public long ID { get; set; }
        public string ChildCostCentreCode { get; set; } = "";
        public string ChildCostCentreDesc { get; set; } = "";
        public long ChildCostCentreID { get; set; }
        public long CompanyChildID { get; set; }
        public long CostCentreID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public long _OrigCostCentreID { get; set; }
    }
}
