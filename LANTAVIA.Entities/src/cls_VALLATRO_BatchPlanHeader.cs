/*
 * Records one batch planning run: the batch card and master batches it covers, who ran and last
 * updated it and when, and the Using fields it ran with.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Batch planning run (VALLATRO_BatchPlanHeader table).
    /// </summary>
    public class cls_VALLATRO_BatchPlanHeader
    {
        public long ID { get; set; }
        public long BatchCardID { get; set; }
        public DateTime DateScheduleRun { get; set; }
        public DateTime DateScheduleUpdated { get; set; }
        public long MasterBatchID { get; set; }
        public long ScheduledByUserID { get; set; }
        public long TopMostMasterBatchID { get; set; }
        public long UpdatedByUserID { get; set; }
        public DateTime UsingDueDate { get; set; }
        /// <summary>
        /// UsingHaveReadyBy and UsingStartASAP are longs, not booleans or YesNoType.
        /// </summary>
        public long UsingHaveReadyBy { get; set; }
        public long UsingStartASAP { get; set; }
        public DateTime UsingStartDate { get; set; }
        public string _TopMostMasterBatchNumber { get; set; } = "";
    }
}
