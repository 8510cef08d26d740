/*
 * Holds one department row with its code, description, audit dates and users, and an active flag.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_Department] table.
    /// </summary>
    public class cls_WMS_Department
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        /// <summary>
        /// Points at another department by ID, so departments can nest under one another.
        /// </summary>
        public long ParentDepartmentID { get; set; }
        /// <summary>
        /// Whether products may be placed in this department, held as a YesNoType flag.
        /// </summary>
        public YesNoType CanContainProductFlag { get; set; }
        public DateTime DateCreated { get; set; }
        public DateTime LastUpdated { get; set; }
        public long EnteredByID { get; set; }
        public long LastUserID { get; set; }
        public YesNoType Active { get; set; }
    }
}
