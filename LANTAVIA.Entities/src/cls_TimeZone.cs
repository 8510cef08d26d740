/*
 * Holds a time zone's offset, whether daylight saving applies, and its daylight-saving date
 * ranges, which start as an empty list.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for time zone.
    /// </summary>
    public class cls_TimeZone
    {
        public long ID { get; set; }
        public int Offset { get; set; }
        public YesNoType DSTUsedFlag { get; set; }
        public List<cls_TimeZoneDSTDate> DSTDates { get; set; } = new List<cls_TimeZoneDSTDate>();
    }
}
