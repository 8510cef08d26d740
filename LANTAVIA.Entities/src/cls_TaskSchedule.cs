using System;
using System.Collections.Generic;
using System.Linq;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// A scheduled task with its reporting groups and its configuration entries (key and value).
    /// </summary>
    public class cls_TaskSchedule : ICloneable
    {
        public cls_TaskSchedule()
        {
        }

        public cls_TaskSchedule(eTaskType eType)
        {
            TaskType = eType;
        }

        public long ID { get; set; }
        public eTaskType TaskType { get; set; }
        public cls_TaskScheduleGroups[] ReportingGroups { get; set; } = Array.Empty<cls_TaskScheduleGroups>();
        public List<cls_TaskScheduleConfig> TaskScheduleConfig { get; set; } = new List<cls_TaskScheduleConfig>();

        /// <summary>
        /// Value of the configuration entry whose key is sConfigKey; "" when there is none.
        /// </summary>
        public string GetConfigValue(string sConfigKey)
        {
            cls_TaskScheduleConfig typConfig = TaskScheduleConfig.FirstOrDefault(x => x._ConfigKey == sConfigKey);
            return typConfig == null ? "" : typConfig.ConfigValue ?? "";
        }

        /// <summary>
        /// Copy whose configuration entries and reporting groups are separate lists, so a change to
        /// one schedule's entries shows as a difference from the other.
        /// </summary>
        public object Clone()
        {
            cls_TaskSchedule typCopy = (cls_TaskSchedule)MemberwiseClone();
            typCopy.TaskScheduleConfig = TaskScheduleConfig.Select(x => new cls_TaskScheduleConfig { _ConfigKey = x._ConfigKey, ConfigValue = x.ConfigValue }).ToList();
            typCopy.ReportingGroups = (cls_TaskScheduleGroups[])ReportingGroups.Clone();
            return typCopy;
        }
    }
}
