using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Finished product of a procedure and its rate.
    /// </summary>
    public class cls_VALLATRO_ProcedureFinProduct
    {
        public long ID { get; set; }
        public decimal UnitsPerHour { get; set; }
    }
}
