using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
	/// <summary>
	/// Synced link between a stocktake and a department, with both IDs mapped through their tables.
	/// </summary>
	[cls_Sync.Table("StocktakeDepartment", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
	public class cls_StocktakeDepartment : cls_Sync
	{
		/// <summary>
		/// These IDs are Int32, while the other stocktake entities use Int64.
		/// </summary>
		[Field(Sync = false)] 
		public Int32   ID { get; set; }

		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Stocktake", GUIDLookup = true, GUIDLookupTable = "Stocktake")] 
		public Int32   StocktakeID { get; set; }

		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Department", GUIDLookup = true, GUIDLookupTable = "WMS_Department")]
		public Int32   DepartmentID { get; set; }
	}
}
