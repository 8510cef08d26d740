/*
 * Describes when a sales order template recurs: a start date, a repeat interval in weeks, an
 * Active flag and a list of days that starts empty.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for sales order template schedule.
    /// </summary>
    public class cls_SalesOrderTemplateSchedule
    {
        public long ID { get; set; }
        public long SalesOrderTemplateID { get; set; }
        public DateTime StartDate { get; set; }
        public int FrequencyWeeks { get; set; }
        public YesNoType Active { get; set; }
        public List<cls_SalesOrderTemplateScheduleDays> Days { get; set; } = new List<cls_SalesOrderTemplateScheduleDays>();
    }
}
