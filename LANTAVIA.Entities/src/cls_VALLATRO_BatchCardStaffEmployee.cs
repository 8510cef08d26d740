using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Employee who worked on a batch card during a shift, with start and end times.
    /// </summary>
    public class cls_VALLATRO_BatchCardStaffEmployee
    {
        public long EmployeeID { get; set; }
        public DateTime EndDateTime { get; set; }
        public DateTime StartDateTime { get; set; }
    }
}
