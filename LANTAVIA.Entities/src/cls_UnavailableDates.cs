/*
 * Marks one day as unavailable at one warehouse, giving the reason by ID; it holds no ID of its
 * own.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for unavailable dates.
    /// </summary>
    public class cls_UnavailableDates
    {
        public DateTime DateDayUnavail { get; set; }
        public long WarehouseID { get; set; }
        public long UnavailReasonID { get; set; }
    }
}
