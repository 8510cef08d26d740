using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Change history of a procedure.
    /// </summary>
    public class cls_VALLATRO_ProcedureHistory
    {
        public long Action { get; set; }
        public DateTime LogWhen { get; set; }
        public long ProcedureID { get; set; }
        public long UserID { get; set; }
    }
}
