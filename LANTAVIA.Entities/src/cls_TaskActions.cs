/*
 * Holds one task action: its type and status, the record it points to, and when it was entered and
 * processed.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TaskActions] table.
    /// </summary>
    public class cls_TaskActions
    {
        public long ID { get; set; }
        public eTaskActionType ActionType { get; set; }
        public ReferenceType ReferenceType { get; set; }
        public long ReferenceID { get; set; }
        public eTaskActionStatus Status { get; set; }
        public DateTime EnteredDate { get; set; }
        public DateTime ProcessedDate { get; set; }
        /// <summary>
        /// Starts as an empty string, not null.
        /// </summary>
        public string Notes { get; set; } = "";
    }
}
