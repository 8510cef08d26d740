/*
 * Holds one column-mapping header for a scheduled task and principal, with its audit fields and
 * the mapping rows it owns in TaskColumnMapping.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TaskColumnMappingHeader] table.
    /// </summary>
    public class cls_TaskColumnMappingHeader
    {
        public long ID { get; set; }
        public long ScheduledTaskID { get; set; }
        public long PrincipalID { get; set; }
        public string FileFormat { get; set; } = "";
        public DateTime CreatedDate { get; set; }
        public long CreatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedByID { get; set; }
        public YesNoType Active { get; set; }
        /// <summary>
        /// Starts as an empty list, so callers can add mappings without a null check.
        /// </summary>
        public List<cls_TaskColumnMapping> TaskColumnMapping { get; set; } = new List<cls_TaskColumnMapping>();
    }
}
