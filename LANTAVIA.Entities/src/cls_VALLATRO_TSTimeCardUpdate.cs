using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Time card update run for a work centre and shift.
    /// </summary>
    public class cls_VALLATRO_TSTimeCardUpdate
    {
        public long ID { get; set; }
        public long ShiftID { get; set; }
        public DateTime ShiftStartDate { get; set; }
        public YesNoType TimeCardsUpdatedFlag { get; set; }
        public long WorkCentreID { get; set; }
    }
}
