/*
 * Holds a standing journal with its detail lines in StandingJNLDetail and its schedule in
 * _TaskSchedule. Both start non-null, so a new header can be walked without null checks.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Standing (recurring) journal (FMS_StandingJNLHeader table) and its schedule.
    /// </summary>
    public class cls_FMS_StandingJNLHeader
    {
        public long ID { get; set; }
        /// <summary>
        /// A new header starts active rather than at the enum's zero value.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public double Amount { get; set; }
        public long CreatedByID { get; set; }
        public DateTime DateCreated { get; set; }
        public string JournalDescription { get; set; } = "";
        public long JournalTypeID { get; set; }
        public DateTime LastUpDated { get; set; }
        public DateTime LastUsedDate { get; set; }
        public string StandingJNLCode { get; set; } = "";
        /// <summary>
        /// Starts as the shared empty array; adding lines means assigning a new array.
        /// </summary>
        public cls_FMS_StandingJNLDetail[] StandingJNLDetail { get; set; } = Array.Empty<cls_FMS_StandingJNLDetail>();
        public long UpdatedByID { get; set; }
        public cls_TaskSchedule _TaskSchedule { get; set; } = new cls_TaskSchedule();
    }
}
