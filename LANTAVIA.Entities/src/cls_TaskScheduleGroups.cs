using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TaskScheduleGroups] table.
    /// </summary>
    public class cls_TaskScheduleGroups
    {
        public long ID { get; set; }
        public long TaskScheduleID { get; set; }
        public long ScheduledTaskGroupID { get; set; }
    }
}
