using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Production line group (MFG_ProductionLineGroup table).
    /// </summary>
    public class cls_MFG_ProductionLineGroup
    {
        public long ID { get; set; }
        public long ProductGroupID { get; set; }
        public long ProductionLineID { get; set; }
    }
}
