/*
 * Describes a warehouse area for the WMS_WHArea table. It holds a code, a description, the owning
 * warehouse, a principal, and a temperature zone and DG class looked up through PARAM. Every one
 * of these is marked Sync = true. Code and description strings, named after the four lookups, are
 * marked Sync = false and default to empty.
 */
using System;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("WMS_WHArea", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_WMS_WHArea : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public Int64 ID { get; set; }


        [cls_Sync.Field(Sync = true)]
        public string AreaCode { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string Description { get; set; } = "";

        /// <summary>
        /// FilterName = "WarehouseId" matches the warehouse reference in the product-warehouse
        /// entity.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse", FilterName = "WarehouseId")]
        public Int64 WarehouseID { get; set; }

        /// <summary>
        /// Active is an int defaulting to 1 here, whereas the other entities use YesNoType.Yes, so
        /// comparisons must use the numeric value.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public int Active { get; set; } = 1;

        /// <summary>
        /// The temperature zone and DG class both resolve by GUID through PARAM, under
        /// Param.TEMPERATURE_ZONE and Param.DG_CLASS respectively.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.TEMPERATURE_ZONE")]
        public Int64 TemperatureZoneID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Principal", GUIDLookup = true, GUIDLookupTable = "WMS_Principal")]
        public Int64 PrincipalID { get; set; }

        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.DG_CLASS")]
        public Int64 DGClassID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }

        /// <summary>
        /// These strings are not kept in step with the IDs by anything in this class, so they stay
        /// empty until a caller sets them.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public string _PrincipalCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _PrincipalDescription { get; set; } = "";

        [cls_Sync.Field(Sync = false)]
        public string _WarehouseCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _WarehouseDescription { get; set; } = "";

        [cls_Sync.Field(Sync = false)]
        public string _TemperatureZoneCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _TemperatureZoneDescription { get; set; } = "";

        [cls_Sync.Field(Sync = false)]
        public string _DGClassCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _DGClassDescription { get; set; } = "";
    }
}
