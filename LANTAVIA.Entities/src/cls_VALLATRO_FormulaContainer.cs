using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Container allowed for a formula (VALLATRO_FormulaContainer table).
    /// </summary>
    public class cls_VALLATRO_FormulaContainer
    {
        public long ID { get; set; }
        public long ContainerID { get; set; }
        public long FormulaID { get; set; }
    }
}
