/*
 * Holds one cycle count run on a date for a warehouse and principal, with its lines in
 * CycleCountLines.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for cycle count header.
    /// </summary>
    public class cls_WMS_CycleCountHeader
    {
        public long ID { get; set; }
        public DateTime CountDate { get; set; }
        public long WarehouseID { get; set; }
        public long PrincipalID { get; set; }
        public YesNoType UngradedOnlyFlag { get; set; }
        /// <summary>
        /// Starts as an empty list, so a new header has no lines but is not null unless a caller
        /// assigns null.
        /// </summary>
        public List<cls_WMS_CycleCountLine> CycleCountLines { get; set; } = new List<cls_WMS_CycleCountLine>();
        public YesNoType Active { get; set; }
    }
}
