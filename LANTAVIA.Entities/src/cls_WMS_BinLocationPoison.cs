using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for bin location poison.
    /// </summary>
    public class cls_WMS_BinLocationPoison
    {
        public long ID { get; set; }
        public long BinLocationID { get; set; }
        public long PoisonScheduleID { get; set; }
    }
}
