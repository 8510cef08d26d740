/*
 * Records one run of a scheduled task: its times, file name, counts of processed lines, exceptions
 * and warnings, report text and exception rows.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TaskHeader] table.
    /// </summary>
    public class cls_TaskHeader
    {
        public long ID { get; set; }
        public long TaskScheduleID { get; set; }
        public long TaskTypeID { get; set; }
        public DateTime ProcessStart { get; set; }
        public int Processed { get; set; }
        public int Exceptions { get; set; }
        public DateTime ProcessEnd { get; set; }
        public string FileName { get; set; } = "";
        public string Report { get; set; } = "";
        public int Warnings { get; set; }
        public long StatusID { get; set; }
        /// <summary>
        /// Starts empty; nothing here ties its length to the Exceptions count.
        /// </summary>
        public List<cls_TaskException> TaskExceptions { get; set; } = new List<cls_TaskException>();
    }
}
