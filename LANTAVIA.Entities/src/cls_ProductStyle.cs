/*
 * Holds a product style's code, description and active flag, with who created and last changed it
 * and when.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [ProductStyle] table.
    /// </summary>
    public class cls_ProductStyle
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public YesNoType Active { get; set; }
        /// <summary>
        /// Until set, both DateTime members hold DateTime.MinValue.
        /// </summary>
        public DateTime DateCreated { get; set; }
        public long CreatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
    }
}
