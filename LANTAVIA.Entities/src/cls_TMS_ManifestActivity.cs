/*
 * Describes one manifest activity with type, notes, audit fields and a three-part duration.
 */
using LANTAVIA.Enums;
using System.ComponentModel.DataAnnotations;
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ManifestActivity
    {
        public long ID { get; set; }
        public long TypeID { get; set; }
        public string Description { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedBy { get; set; }
        /// <summary>
        /// The duration parts are stored separately and nothing here normalizes them, so 90 minutes
        /// stays 90 rather than 1 hour 30.
        /// </summary>
        public decimal DurationDay { get; set; }
        public decimal DurationHour { get; set; }
        public decimal DurationMinute { get; set; }
        public string Notes { get; set; } = "";

        public int _OrderPosition { get; set; }
        public long _ManifestID { get; set; }
    }
}
