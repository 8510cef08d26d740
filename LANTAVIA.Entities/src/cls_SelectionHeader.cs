/*
 * Groups selection criteria under a code and description tied to a program reference and a user,
 * holding its cls_SelectionDetail rows in a list that starts empty; each detail has its own
 * SelectionHeaderID, which adding it to this list does not set.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [SelectionHeader] table.
    /// </summary>
    public class cls_SelectionHeader
    {
        public long ID { get; set; }
        public string ProgramsReference { get; set; } = "";
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public long UserID { get; set; }
        public DateTime LastUpdated { get; set; }
        public List<cls_SelectionDetail> SelectionDetails { get; set; } = new List<cls_SelectionDetail>();
    }
}
