using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TaskScheduleDayTime] table.
    /// </summary>
    public class cls_TaskScheduleDayTime
    {
        public long ID { get; set; }
        public long TaskScheduleID { get; set; }
        public int SchedDay { get; set; }
        public int DayOfWeek { get; set; }
        public string TimeFrom { get; set; } = "";
        public string TimeTo { get; set; } = "";
        public long ShortMonthDayActionID { get; set; }
        public long WeekendActionID { get; set; }
        public string _DOW_Code { get; set; } = "";
        public string _DOW_Description { get; set; } = "";
        public string _DayActionCode { get; set; } = "";
        public string _DayActionDesc { get; set; } = "";
        public string _WeekendActionCode { get; set; } = "";
        public string _WeekendActionDesc { get; set; } = "";
        public eTaskWeekendType ValidWeekendAction { get; set; }
        public eShortMonthDayAction _DayActionEnum { get; set; }

        /// <summary>
        /// Sets _DayActionEnum from its stored number; a number that names no action leaves Undefined.
        /// </summary>
        public void SetValidDayAction(int iDayAction)
        {
            _DayActionEnum = Enum.IsDefined(typeof(eShortMonthDayAction), iDayAction) ? (eShortMonthDayAction)iDayAction : eShortMonthDayAction.Undefined;
        }

        /// <summary>
        /// Hours part of TimeFrom ("HH:mm"); 0 when TimeFrom is blank.
        /// </summary>
        public int GetTimeFromHours
        {
            get { return TimePart(TimeFrom, 0); }
        }

        /// <summary>
        /// Minutes part of TimeFrom ("HH:mm"); 0 when TimeFrom is blank.
        /// </summary>
        public int GetTimeFromMinutes
        {
            get { return TimePart(TimeFrom, 1); }
        }

        private static int TimePart(string sTime, int iPart)
        {
            string[] sParts = (sTime ?? "").Split(':');
            int iValue;
            return sParts.Length > iPart && int.TryParse(sParts[iPart].Trim(), out iValue) ? iValue : 0;
        }
    }
}
