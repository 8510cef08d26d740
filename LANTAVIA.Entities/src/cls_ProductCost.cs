/*
 * Maps one ProductCost row for cls_Sync. The row holds a product's cost price from an effective
 * date, its labour, overhead, material, external processing and packaging amounts, a floor cost, a
 * provisional flag and a typed reference.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("ProductCost", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_ProductCost : cls_Sync
    {
        #region Properties
        /// <summary>
        /// ID is the only member marked Sync = false.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long ID;

        /// <summary>
        /// ProductID and UserID carry GUID lookups against the Product and User tables.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public long ProductID;

        [cls_Sync.Field(Sync = true)]
        public DateTime EffectiveDate;

        [cls_Sync.Field(Sync = true)]
        public double CostPrice;

        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated;

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public long UserID;

        [cls_Sync.Field(Sync = true)]
        public double LabourCost;

        [cls_Sync.Field(Sync = true)]
        public double OverheadCost;

        [cls_Sync.Field(Sync = true)]
        public double MaterialCost;

        [cls_Sync.Field(Sync = true)]
        public double ExternalProcCost;

        [cls_Sync.Field(Sync = true)]
        public double PackagingCost;

        [cls_Sync.Field(Sync = true)]
        public YesNoType ProvisionalFlag;

        /// <summary>
        /// The lookup maps into Param.PRODUCT_COST_TYPE on ID, with NumField2 named as the
        /// reference field.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_COST_TYPE", LookupTableName = "Param.PRODUCT_COST_TYPE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long ReferenceTypeID;

        /// <summary>
        /// ReferenceID is tied to ReferenceTypeID through LookUpFieldName and has IgnoreValidation
        /// set, so its table follows the chosen type.
        /// </summary>
        [cls_Sync.Field(Sync = true, LookUpFieldName = "ReferenceTypeID", IgnoreValidation = true)]
        public long ReferenceID;

        [cls_Sync.Field(Sync = true)]
        public double FloorCost;

        [cls_Sync.Field(Sync = true)]
        public long ReasonID; 
        #endregion

    }
}
