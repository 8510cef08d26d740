/*
 * One calendar period of a production line year, from PeriodStartDate to PeriodEndDate, with its
 * days in _Day.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Calendar period of a production line (MFG_ProductionLineCalendar table) with its days.
    /// </summary>
    public class cls_MFG_ProductionLineCalendar
    {
        public long ID { get; set; }
        /// <summary>
        /// DefaultDailyQty is decimal here but double on the day entity, so copying it down needs a
        /// cast.
        /// </summary>
        public decimal DefaultDailyQty { get; set; }
        public int DefaultDailyStages { get; set; }
        public string PeriodCode { get; set; } = "";
        public DateTime PeriodEndDate { get; set; }
        public string PeriodName { get; set; } = "";
        public string PeriodShortName { get; set; } = "";
        public DateTime PeriodStartDate { get; set; }
        public long PeriodStatusID { get; set; }
        public long ProductionLineYearID { get; set; }
        public cls_MFG_ProductionLineDay[] _Day { get; set; } = Array.Empty<cls_MFG_ProductionLineDay>();
        /// <summary>
        /// Holds a second end date beside PeriodEndDate; nothing in this class keeps the two in
        /// step.
        /// </summary>
        public DateTime _PeriodEndDate_PreviousValue { get; set; }
    }
}
