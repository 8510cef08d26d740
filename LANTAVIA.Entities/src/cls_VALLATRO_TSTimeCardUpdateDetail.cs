using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Hours a time card update added to one time card.
    /// </summary>
    public class cls_VALLATRO_TSTimeCardUpdateDetail
    {
        public long ID { get; set; }
        public decimal HoursAdded { get; set; }
        public long MFG_TimeCardID { get; set; }
        public long VALLATRO_TSTimeCardUpdateID { get; set; }
    }
}
