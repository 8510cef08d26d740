/*
 * Records, for one warehouse and principal pair, which weekdays a cycle count may run on, with one
 * YesNoType flag for each day from Monday to Sunday.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_CycleCountDays] table.
    /// </summary>
    public class cls_WMS_CycleCountDays
    {
        public long ID { get; set; }
        public long WarehouseID { get; set; }
        public long PrincipalID { get; set; }
        /// <summary>
        /// The seven days are separate properties rather than a set, so a reader checks each day's
        /// flag by name.
        /// </summary>
        public YesNoType MondayFlag { get; set; }
        public YesNoType TuesdayFlag { get; set; }
        public YesNoType WednesdayFlag { get; set; }
        public YesNoType ThursdayFlag { get; set; }
        public YesNoType FridayFlag { get; set; }
        public YesNoType SaturdayFlag { get; set; }
        public YesNoType SundayFlag { get; set; }
    }
}
