/*
 * Holds one stocktake count line, tagged for the "StocktakeLine" table with cls_Sync as its sync
 * type. It ties a stocktake to a warehouse, principal, bin, product and grade, and holds batch
 * details, the SOH and counted quantities, and page and line numbers. As in the header, each Field
 * attribute marks whether the property is synced. References are synced through GUID lookups
 * against the named tables. Per-count entries sit in CountLines, which is not synced.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
	[cls_Sync.Table("StocktakeLine", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
	public class cls_StocktakeLine: cls_Sync
	{
		[Field(Sync = false)]
		public Int64 ID { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Stocktake", GUIDLookup = true, GUIDLookupTable = "Stocktake")]
		public Int64 StocktakeID { get; set; }
		/// <summary>
		/// The batch-bin link is not synced, even though it names WMS_ProdWHBatchBin for lookup.
		/// </summary>
		[Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_WMS_ProdWHBatchBin", GUIDLookup = true, GUIDLookupTable = "WMS_ProdWHBatchBin")]
		public Int64 WHBatchBinID { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse", FilterName = "WarehouseId")]
		public Int64 WarehouseID { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Principal", GUIDLookup = true, GUIDLookupTable = "WMS_Principal")]
		public Int64 PrincipalID { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_BinLocation", GUIDLookup = true, GUIDLookupTable = "WMS_BinLocation")]
		public Int64 BinLocationID { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
		public Int64 ProductID { get; set; }
		[Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass="Param.PRODUCT_GRADE")]
		public Int64 GradeID { get; set; }
		[Field(Sync = true)] 
		public DateTime UseByDate { get; set; }
		[Field(Sync = true)] 
		public DateTime MfgDate { get; set; }
		[Field(Sync = true)] 
		public String Serial_Batch { get; set; } = "";
		[Field(Sync = true)] 
		public Double SOHQty { get; set; }
		/// <summary>
		/// SOHQty and CountQty are both Double here, while cls_StocktakeEntry carries its count as
		/// Int64.
		/// </summary>
		[Field(Sync = true)] 
		public Double CountQty { get; set; }
		[Field(Sync = true)] 
		public Int64 PageNo { get; set; }
		[Field(Sync = true)] 
		public Int64 LineNo { get; set; }
		[Field(Sync = true)] 
		public String LineNotes { get; set; } = "";
		/// <summary>
		/// JobID, BatchCardID and PackageID all have lookup metadata but are excluded from sync.
		/// </summary>
		[Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_MFG_Job", GUIDLookup = true, GUIDLookupTable = "MFG_Job")] 
		public Int64 JobID { get; set; }
		[Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_VALLATRO_BatchCard", GUIDLookup = true, GUIDLookupTable = "VALLATRO_BatchCard")] 
		public Int64 BatchCardID { get; set; }
		[Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_WMS_Package", GUIDLookup = true, GUIDLookupTable = "WMS_Package")] 
		public Int64 PackageID { get; set; }
		[Field(Sync = true)] 
		public YesNoType PreCounted { get; set; }
		[Field(Sync = true)] 
		public decimal WIPQty { get; set; }
		[Field(Sync = true)] 
		public String ManualReason { get; set; } = "";
		[Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.STOCK_ADJUST_REASON")]
		public Int64 ReasonID { get; set; }
		[Field(Sync = true)] 
		public Double ProductCost { get; set; }
		/// <summary>
		/// StockNotesID is a string on this line, though other classes here type it as Int64.
		/// </summary>
		[Field(Sync = true)] 
		public String StockNotesID { get; set; }

		/// <summary>
		/// CountLines starts as an empty list and is not synced.
		/// </summary>
		[Field(Sync = false)]
		public List<cls_StocktakeLineCount> CountLines { get; set; } = new List<cls_StocktakeLineCount>();
		/// <summary>
		/// This member has no Field attribute at all, unlike every other property in the class.
		/// </summary>
		public String _StockNotesText { get; set; } = "";
    }
}
