using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TimeZoneDSTDate] table.
    /// </summary>
    public class cls_TimeZoneDSTDate
    {
        public long ID { get; set; }
        public long TimeZoneID { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
    }
}
