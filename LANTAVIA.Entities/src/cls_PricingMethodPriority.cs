/*
 * Pricing method priority record mapped to the PricingMethodPriority table for sync: code,
 * description, a numeric priority, an active flag, the time and user of the last update, and an
 * EnumPricingMethodPriority value for the row.
 */
using System;
using System.ComponentModel;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("PricingMethodPriority", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_PricingMethodPriority : LANTAVIA.Entities.cls_Sync {
        /// <summary>
        /// The local ID is not synced, while every other member is.
        /// </summary>
        [cls_Sync.Field(Sync =false)]
        public long ID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string Code { get; set; } = "";
        [cls_Sync.Field(Sync =true)]
        public string Description { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public long Priority { get; set; }
        /// <summary>
        /// New entries start active.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;
        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookupTable = "User", GUIDLookup = true)]
        public long UserID { get; set; }
        /// <summary>
        /// The enum value is synced like a plain data field, so it travels with the row.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public EnumPricingMethodPriority EnumID { get; set; }
       
    }
}
