using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for shift.
    /// </summary>
    public class cls_Shift : ICloneable, IComparable<cls_Shift>
    {
        public long ID { get; set; }
        public int AutoScheduleMinutes { get; set; }
        public DateTime StartTime { get; set; }
        public string Name { get; set; } = "";
        public string Code { get; set; } = "";
        public bool RunsOverMidnight { get; set; }
        public DateTime EndTime { get; set; }
        public decimal OverallHours { get; set; }
        public decimal DailyOverheadPerc { get; set; }
        public TimeSpan Duration { get; set; }

        /// <summary>
        /// Shallow copy: lists and objects held by this one are shared with the copy.
        /// </summary>
        public object Clone()
        {
            return MemberwiseClone();
        }

        /// <summary>
        /// Shifts order by their start: the batch planning sorts the shifts it found by it.
        /// </summary>
        public int CompareTo(cls_Shift other)
        {
            return other == null ? 1 : StartTime.CompareTo(other.StartTime);
        }
    }
}
