/*
 * Date-bounded values for one pricing header, mapped to the PricingEffectiveDate table for sync:
 * effective, end and review dates, fixed and minimum values, maximum quantity settings, supplier
 * claim amount, notes and the users who created and updated it. Quantity breaks are kept in a
 * SortedList that is not synced. Clone gives a copy that owns its own break list, while every
 * other member is copied as it stands.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("PricingEffectiveDate", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_PricingEffectiveDate : LANTAVIA.Entities.cls_Sync, ICloneable
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        /// <summary>
        /// Points back to the owning cls_PricingHeader and is synced through a GUID lookup on the
        /// PricingHeader table.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "cls_PricingHeader", GUIDLookupTable = "PricingHeader", GUIDLookup = true)]
        public long PricingHeaderID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime EffectiveDate { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime EndDate { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime ReviewDate { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double FixedValue { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double MinimumValue { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;
        [cls_Sync.Field(Sync = true)]
        public string Notes { get; set; } = "";
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookupTable = "User", GUIDLookup = true)]
        public long CreatedByID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime DateCreated { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookupTable = "User", GUIDLookup = true)]
        public long UpdatedByID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime DateUpdated { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Creditor", GUIDLookupTable = "Creditor", GUIDLookup = true)]
        public long SupplierID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public decimal ClaimAmount { get; set; }
        [cls_Sync.Field(Sync = true)]
        public enumMaximumValueType MaximumQtyTypeEnum;
        [cls_Sync.Field(Sync = true)]
        public decimal MaximumQty = 0;
        /// <summary>
        /// Held only in memory and excluded from sync; the non-generic SortedList keeps its entries
        /// ordered by key.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public SortedList QuantityBreak = new SortedList();
        [cls_Sync.Field(Sync = true)]
        public string Comments = "";
        /// <summary>
        /// The underscore-prefixed fields hold working state and are excluded from sync.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public bool _UseEndDate = false;
        [cls_Sync.Field(Sync = false)]
        public string _SQL_ReferenceID = "";
        /// <summary>
        /// Has no sync attribute, unlike every other member of this class.
        /// </summary>
        public long PricingHeaderNumField1 { get; set; }

        public object Clone()
        {
            var newCls = (cls_PricingEffectiveDate)MemberwiseClone();
            // A null list stays null in the copy, because MemberwiseClone already copied the null
            // reference.
            if (QuantityBreak != null)
            {
                // SortedList.Clone is shallow: the copy gets its own list, so adding or removing
                // breaks there leaves the source alone, but the keys and values stay shared.
                newCls.QuantityBreak = (SortedList)QuantityBreak.Clone();
            }
            return newCls;
        }
    }







}
