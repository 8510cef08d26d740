/*
 * Groups weekday schedules in CycleCountDays with one ungraded-only flag; the list starts empty,
 * not null.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for cycle count setup.
    /// </summary>
    public class cls_WMS_CycleCountSetup
    {
        public YesNoType UngradedOnlyFlag { get; set; }
        public List<cls_WMS_CycleCountDays> CycleCountDays { get; set; } = new List<cls_WMS_CycleCountDays>();
    }
}
