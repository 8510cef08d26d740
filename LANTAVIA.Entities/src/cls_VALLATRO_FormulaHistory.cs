using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Change history of a formula (VALLATRO_FormulaHistory table).
    /// </summary>
    public class cls_VALLATRO_FormulaHistory
    {
        public long ID { get; set; }
        public long Action { get; set; }
        public long FormulaID { get; set; }
        public DateTime LogWhen { get; set; }
        public long UserID { get; set; }
    }
}
