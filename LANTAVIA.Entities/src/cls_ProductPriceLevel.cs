/*
 * Maps one ProductPriceLevel row for cls_Sync: a price for a product, unit of measure and price
 * level from an effective date, with the last-update user and a product group.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("ProductPriceLevel", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_ProductPriceLevel : cls_Sync
    {
        #region Properties

        /// <summary>
        /// ID is the only member marked Sync = false.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public long ProductID { get; set; }

        /// <summary>
        /// UOMID and ProductGroupID point at Param lists without a GUID lookup, unlike ProductID,
        /// PriceLevelID and UserID.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "Param.UNIT_OF_MEASURE")]
        public long UOMID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime EffectiveDate { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "cls_PriceLevel", GUIDLookup = true, GUIDLookupTable = "PriceLevel")]
        public long PriceLevelID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public double Price { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public long UserID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.PRODUCT_GROUP")]
        public long ProductGroupID { get; set; }

        #endregion
    }
}
