using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// BAS (tax return) period.
    /// </summary>
    public class cls_FMS_BAS_Calendar
    {
        public long ID { get; set; }
    }
}
