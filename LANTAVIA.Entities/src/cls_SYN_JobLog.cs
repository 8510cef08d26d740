/*
 * Data record logging one run of a job under a schedule against a database: start and end times,
 * record count and whether it succeeded.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SYN_JobLog
    {
        public Int64 ID { get; set; }
        public Int64 JobID { get; set; }
        public Int64 ScheduleID { get; set; }
        public Int64 DatabaseID { get; set; }
        public DateTime StartDateTime { get; set; }
        public DateTime EndDateTime { get; set; }
        public Int32 RecordCount { get; set; }
        public YesNoType Successful { get; set; }
    }
}
