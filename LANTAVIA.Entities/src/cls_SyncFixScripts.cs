/*
 * Describes a named SQL statement in the SyncFixScripts table, marked for sync through cls_Sync
 * attributes. Every field except ID is synced, and the two user IDs use GUID lookup against the
 * User table.
 */
using System;

namespace LANTAVIA.Entities {
	[cls_Sync.Table("SyncFixScripts", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
	public class cls_SyncFixScripts : cls_Sync {
		/// <summary>
		/// ID is the only field here flagged Sync = false.
		/// </summary>
		[cls_Sync.Field(Sync = false)]
		public long ID { get; set; }

		[cls_Sync.Field(Sync = true)]
		public string Name { get; set; } = "";

		[cls_Sync.Field(Sync = true)]
		public string SQLStatement { get; set; } = "";

		[cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
		public long EnteredByID { get; set; }

		[cls_Sync.Field(Sync = true)]
		public DateTime DateEntered { get; set; }

		[cls_Sync.Field(Sync = true)]
		public DateTime LastUpdated { get; set; }

		[cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
		public long LastUserID { get; set; }

		[cls_Sync.Field(Sync = true)]
		public DateTime LastExecuted { get; set; }

		[cls_Sync.Field(Sync = true)]
		public string Notes { get; set; } = "";
	}
}
