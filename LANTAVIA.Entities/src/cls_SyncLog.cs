/*
 * Records one sync run in the SyncLog table: the sync config it belongs to, when it ran, a numeric
 * result, the number of records updated and a message.
 */
using System;

namespace LANTAVIA.Entities {
    [cls_Sync.Table("SyncLog", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
	public class cls_SyncLog : cls_Sync {
		[cls_Sync.Field(Sync = false)]
		public long ID { get; set; }
		/// <summary>
		/// SyncConfigID is resolved by GUID lookup against SyncConfig, with cls_SyncConfig as its
		/// dependant class.
		/// </summary>
		[cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_SyncConfig", GUIDLookup = true, GUIDLookupTable = "SyncConfig")]
		public long SyncConfigID { get; set; }
		[cls_Sync.Field(Sync = true)]
		public DateTime SyncDateTime { get; set; }
		[cls_Sync.Field(Sync = true)]
		public long Result { get; set; }
		[cls_Sync.Field(Sync = true)]
		public long RecordsUpdated { get; set; }
		/// <summary>
		/// Message has no initializer, so it is null until set.
		/// </summary>
		[cls_Sync.Field(Sync = true)]
		public string Message { get; set; }
	}
}
