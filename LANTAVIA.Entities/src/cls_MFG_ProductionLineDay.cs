/*
 * One day of a production line calendar, with its default quantity and stages and its links back
 * to the year and the calendar period.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Day of a production line calendar (MFG_ProductionLineDay table).
    /// </summary>
    public class cls_MFG_ProductionLineDay
    {
        public long ID { get; set; }
        /// <summary>
        /// New days start active.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime DayDate { get; set; }
        public double DefaultDailyQty { get; set; }
        public int DefaultDailyStages { get; set; }
        public long ProductionLineYearID { get; set; }
        public long UnAvailableStatusID { get; set; }
        public long _ProductionLineCalendarID { get; set; }
        /// <summary>
        /// _ScheduledQty counts in whole units as an int, unlike the double DefaultDailyQty.
        /// </summary>
        public int _ScheduledQty { get; set; }
    }
}
