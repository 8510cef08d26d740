using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for task schedule config.
    /// </summary>
    public class cls_TaskScheduleConfig
    {
        public string _ConfigKey { get; set; } = "";
        public string ConfigValue { get; set; } = "";
    }
}
