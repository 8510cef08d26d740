/*
 * Describes one GL period: its name forms, start and end dates, status, and the GL year it belongs
 * to through YearID.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL period of the financial calendar.
    /// </summary>
    public class cls_FMS_GL_Calendar
    {
        public long ID { get; set; }
        public string GLPeriod { get; set; } = "";
        public DateTime PeriodEndDate { get; set; }
        public string PeriodName { get; set; } = "";
        public string PeriodShortName { get; set; } = "";
        public DateTime PeriodStartDate { get; set; }
        public long PeriodStatusID { get; set; }
        public long YearID { get; set; }
    }
}
