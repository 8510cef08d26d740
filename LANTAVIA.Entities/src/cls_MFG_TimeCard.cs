/*
 * One time card: an employee's normal, time-and-a-half and double hours on a date, booked against
 * a job, batch card, shift and work centre, with who created and last updated it.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Time card of a manufacturing job (MFG_TimeCard table).
    /// </summary>
    public class cls_MFG_TimeCard
    {
        public long ID { get; set; }
        public long BatchCardID { get; set; }
        public long CreatedByID { get; set; }
        public DateTime DateCreated { get; set; }
        public DateTime DateUpdated { get; set; }
        public double DoubleHours { get; set; }
        public long EmployeeID { get; set; }
        public long JobID { get; set; }
        public double NormalHours { get; set; }
        public long ShiftID { get; set; }
        public DateTime TimeCardDate { get; set; }
        public double TimeHalfHours { get; set; }
        public long UpdatedByID { get; set; }
        /// <summary>
        /// UpdatedFlag and WorkedFullShiftFlag are plain ints rather than YesNoType, so any value
        /// fits and this class does not limit them.
        /// </summary>
        public int UpdatedFlag { get; set; }
        public long WorkCentreID { get; set; }
        public int WorkedFullShiftFlag { get; set; }
        public string _BatchNumber { get; set; } = "";
        public string _EmployeeNo { get; set; } = "";
        public bool _IsAutoManaged { get; set; }
        /// <summary>
        /// _IsDeleted is a separate bool; setting it changes nothing else here.
        /// </summary>
        public bool _IsDeleted { get; set; }
        public string _JobNumber { get; set; } = "";
        public string _WorkCentreCode { get; set; } = "";
    }
}
