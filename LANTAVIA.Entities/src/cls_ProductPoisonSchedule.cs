/*
 * Links one product to a poison schedule and a bin location through three long IDs, with ID as the
 * row's key.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for product poison schedule.
    /// </summary>
    public class cls_ProductPoisonSchedule
    {
        public long ID { get; set; }
        public long PoisonScheduleID { get; set; }
        public long BinLocationID { get; set; }
        public long ProductID { get; set; }
    }
}
