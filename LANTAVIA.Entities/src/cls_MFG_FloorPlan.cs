/*
 * Represents one floor plan row: a code, two descriptions, notes, an int Active value, and who
 * created and last updated it and when. Strings start empty; IDs start at 0 and dates at
 * DateTime.MinValue.
 */
using System;

namespace LANTAVIA.Entities
{
    // FloorPlan table definition
    #region Floor Plan

    public class cls_MFG_FloorPlan
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public string SecondDescription { get; set; } = "";
        public string Notes { get; set; } = "";
        public int Active { get; set; }
        public long CreatedBy { get; set; }
        public DateTime CreatedDate { get; set; }
        public long LastUpdatedBy { get; set; }
        public DateTime LastUpdatedDate { get; set; }
    }
    #endregion
}
