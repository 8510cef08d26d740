/*
 * Tracks sync progress for each class name in the SyncLogStatus table: the request time, the time
 * and GUID of the last get and the last post, a status value, and the warehouse and sync config
 * the row belongs to.
 */
using System;

namespace LANTAVIA.Entities {
    [cls_Sync.Table("SyncLogStatus", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
	public class cls_SyncLogStatus : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        /// <summary>
        /// These times use DateTimeOffset, so each carries its offset, unlike the DateTime fields
        /// in the other sync entities.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public DateTimeOffset SyncRequestDateTime { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTimeOffset LastGetSyncDateTime { get; set; }
        [cls_Sync.Field(Sync = true)]
        public Guid LastGetSyncGUID { get; set; }
        /// <summary>
        /// WarehouseID is an int while the other IDs are long; it maps to WMS_Warehouse by GUID and
        /// sets FilterName to WarehouseId.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse", FilterName = "WarehouseId")]
        public int WarehouseID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string ClassName { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public int SyncStatus { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTimeOffset LastPostSyncDateTime { get; set; }
        [cls_Sync.Field(Sync = true)]
        public Guid LastPostSyncGUID { get; set; }
        /// <summary>
        /// Of the sync fields shown, only this one sets IgnoreValidation = true.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_SyncConfig", GUIDLookup = true, GUIDLookupTable = "SyncConfig", IgnoreValidation = true)]
        public long SyncConfigID { get; set; }
    }
}
