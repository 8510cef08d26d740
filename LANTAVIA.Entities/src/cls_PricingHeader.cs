/*
 * Pricing header mapped to the PricingHeader table for sync, with a pricing code, a pricing type
 * and twelve numbered slots. Each slot pairs a pricing table type with a table ID. Each type is
 * synced through a GUID lookup on the PARAM table. Each table ID names its slot's type through
 * LookUpFieldName, so the two members of a slot belong together. One effective-date record is
 * embedded, and Clone gives the copy its own clone of it.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("PricingHeader", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_PricingHeader : LANTAVIA.Entities.cls_Sync, ICloneable
    {
        /// <summary>
        /// The local ID is not synced.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        
        /// <summary>
        /// Synced with the PRICING_CODE parameter named as the dependant class, with no GUID
        /// lookup, unlike the table type slots below.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "Param.PRICING_CODE")]
        public long PricingCodeID { get; set; }

        /// <summary>
        /// Not synced with this row, because the effective-date record syncs to its own table and
        /// points back through PricingHeaderID. It starts as a new object, and Clone calls its
        /// Clone directly, so it must not be null.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public cls_PricingEffectiveDate PricingEffectiveDate { get; set; } = new cls_PricingEffectiveDate();

        /// <summary>
        /// Slot 1 of 12: the type names Param.PRICING_TABLE as its dependant and lookup table, with
        /// ID as the lookup field and NumField2 as the reference field, and syncs through a GUID
        /// from PARAM. Slots 2 to 12 repeat these settings.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_1 { get; set; }
        /// <summary>
        /// LookUpFieldName ties this table ID to PricingTableTypeID_1, so it is read against the
        /// type in the same slot; set or change the pair together, and the same holds for each
        /// later slot.
        /// </summary>
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_1")]
        public long PricingTableID_1 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_2 { get; set; }
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_2")]
        public long PricingTableID_2 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_3 { get; set; }
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_3")]
        public long PricingTableID_3 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_4 { get; set; }
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_4")]
        public long PricingTableID_4 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_5 { get; set; }
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_5")]
        public long PricingTableID_5 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_6 { get; set; }
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_6")]
        public long PricingTableID_6 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_7 { get; set; }
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_7")]
        public long PricingTableID_7 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_8 = 0;
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_8")]
        public long PricingTableID_8 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_9 { get; set; }
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_9")]
        public long PricingTableID_9 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_10 { get; set; }
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_10")]
        public long PricingTableID_10 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_11 { get; set; }
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_11")]
        public long PricingTableID_11 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookupTable = "PARAM", GUIDLookup = true, DependantClass = "Param.PRICING_TABLE", LookupTableName = "Param.PRICING_TABLE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public long PricingTableTypeID_12 { get; set; }
        [cls_Sync.Field(Sync = true, LookUpFieldName = "PricingTableTypeID_12")]
        public long PricingTableID_12 { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// Synced as a plain number with no lookup or dependant class.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public long PricingTypeID { get; set; }
        /// <summary>
        /// The underscore-prefixed members are working values and are not synced.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public enumInternalPricingCode _PricingCodeEnum { get; set; }
        [cls_Sync.Field(Sync = false)]
        public bool _CanBeExtraCharge = false;
        public object Clone()
        {
            // MemberwiseClone copies the code, type, every slot and both underscore members as
            // they stand.
            var newCls = (cls_PricingHeader)MemberwiseClone();
            // Only the effective-date record is replaced, so edits to the copy's dates or break
            // list leave the source's alone. The cast is needed because that Clone returns object.
            newCls.PricingEffectiveDate = (cls_PricingEffectiveDate)PricingEffectiveDate.Clone();
            return newCls;

        }

    }



}
