/*
 * Stores a user's named manifest filter with destination, type and date-range flags, sharing and
 * default settings, and its list of per-column criteria.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ManifestCriteria
    {
        #region property declarations
        public long ID { get; set; }
        public long UserID { get; set; }
        public string Name { get; set; } = string.Empty;
        public YesNoType AllDestinationsFlag { get; set; }
        public YesNoType PickupFlag { get; set; }
        public YesNoType DeliveryFlag { get; set; }
        public YesNoType ProposedFlag { get; set; }
        public YesNoType DirectFlag { get; set; }
        public int DeliveryDateOffset { get; set; }
        /// <summary>
        /// DateTime.Now is evaluated as each instance is constructed, in local time, so both dates
        /// start at creation time until overwritten.
        /// </summary>
        public DateTime CreatedDate { get; set; } = DateTime.Now;
        public DateTime LastUpdated { get; set; } = DateTime.Now;
        public int ScreenMode { get; set; }
        public YesNoType DeliveryRunID { get; set; }
        public YesNoType TodayFlag { get; set; }
        public YesNoType TomorrowFlag { get; set; }
        public YesNoType ThisWeekFlag { get; set; }
        public YesNoType NextWeekFlag { get; set; }
        public YesNoType GlobalUseFlag { get; set; }
        public int ShareWithUserID { get; set; }
        public YesNoType DefaultConfigFlag { get; set; }
        #endregion properties

        /// <summary>
        /// Starts as an empty list, so a criteria with no columns has zero entries rather than
        /// null.
        /// </summary>
        public List<cls_TMS_ManifestColumnCriteria> ColumnCriteria { get; set; } = new List<cls_TMS_ManifestColumnCriteria>();
    }
}
