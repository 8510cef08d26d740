/*
 * Holds one downtime record for a work centre and shift, with start and end times, a stored
 * duration, a free-text reason, a reason code and audit fields.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_Downtime
    {
        //Fields of Downtime. Ref: LANTAVIA_VALLATRO_Downtime
        public long ID { get; set; } = 0;
        public DateTime ShiftStartTime { get; set; } = DateTime.MinValue;
        public long WorkCentreID { get; set; } = 0;
        public long ShiftID { get; set; } = 0;
        public DateTime StartTime { get; set; } = DateTime.MinValue;
        public DateTime EndTime { get; set; } = DateTime.MinValue;
        /// <summary>
        /// The duration is stored on its own and is not computed from StartTime and EndTime here,
        /// so whoever sets the times must also keep this value in step.
        /// </summary>
        public long DurationMinutes { get; set; } = 0;
        public string Reason { get; set; } = "";
        public long ReasonCodePID { get; set; } = 0;
        public DateTime DateCreated { get; set; } = DateTime.MinValue;
        public long CreatedByID { get; set; } = 0;
        public DateTime LastUpdated { get; set; } = DateTime.MinValue;
        public long UpdatedByID { get; set; } = 0;
        public long QuestionSetID { get; set; } = 0;
        public long VALLATRO_QAAnswerID { get; set; } = 0;
    }
}
