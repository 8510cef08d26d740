using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// How often a scheduled task runs: its schedule type, interval and day/time entries.
    /// </summary>
    public class cls_TaskFrequency
    {
        public List<cls_TaskScheduleDayTime> TaskScheduleDayTime { get; set; } = new List<cls_TaskScheduleDayTime>();
        public eTaskScheduleType ScheduleType { get; set; }
        public long Seconds { get; set; }
        public YesNoType ExcludeWeekends { get; set; }
        public DateTime ScheduleStartTime { get; set; }
        public DateTime ScheduleEndTime { get; set; }
        public DateTime ScheduleStart { get; set; }
        public DateTime ScheduleEnd { get; set; }
    }
}
