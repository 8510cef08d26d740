/*
 * Price level record mapped through cls_Sync attributes to the PriceLevel table: code,
 * description, discount level, default discount, mark-up percent, active and editable flags, and
 * the time and user of the last update.
 */
using System;
using System.ComponentModel;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("PriceLevel", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_PriceLevel  : LANTAVIA.Entities.cls_Sync
    {
        /// <summary>
        /// The local ID is excluded from sync, while the fields below are synced.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        [cls_Sync.Field(Sync =true)]
        public string Code { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Description { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public long DiscountLevel { get; set; }
       [cls_Sync.Field(Sync = true)]
        public double DefaultDiscount { get; set; }
        [cls_Sync.Field(Sync= true)]
        public decimal MarkUpPercent { get; set; }
        /// <summary>
        /// New price levels start active.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;
        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// The user is synced through a GUID lookup on the User table, with cls_User named as the
        /// dependant class.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookupTable = "User", GUIDLookup = true)]
        public long UserID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType Editable { get; set; }
       
    }
}
