using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for sales order template schedule days.
    /// </summary>
    public class cls_SalesOrderTemplateScheduleDays
    {
        public long ID { get; set; }
        public long SalesOrderTemplateScheduleID { get; set; }
        public int DayOfWeekEnum { get; set; }
    }
}
