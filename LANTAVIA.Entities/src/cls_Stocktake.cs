/*
 * Holds one stocktake header: its filter settings, status and audit fields, plus its count lines.
 * The class is tagged for the "Stocktake" table with cls_Sync as its sync type. Each property
 * carries a Field attribute that marks whether it is synced. For ID references, the attribute also
 * names the dependent class and the table used for GUID lookup. Underscore-prefixed members, the
 * ID lists and Lines are all marked Sync = false and travel with the record without being synced.
 * The constructor gives Lines an empty array, so callers never meet a null Lines on a new
 * instance.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
	[cls_Sync.Table("Stocktake", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")] 
	public class cls_Stocktake: cls_Sync
	{
		/// <summary>
		/// The row's own ID is excluded from sync, while the foreign keys below are synced through
		/// a GUID lookup against their named tables.
		/// </summary>
		[Field(Sync = false)] 
		public Int64 ID { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse", FilterName = "WarehouseId")] 
		public Int64 WarehouseID { get; set; }
		/// <summary>
		/// Parameter-backed references use the shared "PARAM" lookup table, with DependantClass
		/// naming the parameter kind rather than a class. ReportGroupID, StocktakeStatusID, GradeID
		/// and AccessRatingID follow the same pattern.
		/// </summary>
		[Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_GROUP")] 
		public Int64 ProductGroupID { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_WHArea", GUIDLookup = true, GUIDLookupTable = "WMS_WHArea")] 
		public Int64 AreaID { get; set; }
		/// <summary>
		/// Both ends of the bin pair resolve against WMS_BinLocation. Their display codes are held
		/// in _BinLocationCode_From and _BinLocationCode_To.
		/// </summary>
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_BinLocation", GUIDLookup = true, GUIDLookupTable = "WMS_BinLocation")] 
		public Int64 BinLocationID_From { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_BinLocation", GUIDLookup = true, GUIDLookupTable = "WMS_BinLocation")] 
		public Int64 BinLocationID_To { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")] 
		public Int64 ProductID { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Principal", GUIDLookup = true, GUIDLookupTable = "WMS_Principal")] 
		public Int64 PrincipalID { get; set; }
		[Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_REPORTING_GROUP")] 
		public Int64 ReportGroupID { get; set; }
		[Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.STOCKTAKE_STATUS")] 
		public Int64 StocktakeStatusID { get; set; }

		/// <summary>
		/// Plain scalar fields like this one are synced as-is, with no GUID lookup.
		/// </summary>
		[Field(Sync = true)] 
		public String Description { get; set; } = "";
		[Field(Sync = true)] 
		public Int32 Printed { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
		public Int64 CreatedBy { get; set; }
		[Field(Sync = true)] 
		public String SnapshotNo { get; set; } = "";
		[Field(Sync = true)] 
		public DateTime LastUpdated { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
		public Int64 LastUserID { get; set; }
		[Field(Sync = true)] 
		public DateTime DateCreated { get; set; }
		[Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Debtor", GUIDLookup = true, GUIDLookupTable = "Debtor")] 
		public Int64 CustomerID { get; set; }
		[Field(Sync = true)] 
		public YesNoType OnlyOwnStock { get; set; }
		[Field(Sync = true)] 
		public DateTime NoTransUntilDate { get; set; }
		[Field(Sync = true)] 
		public YesNoType EndOfMonthFlag { get; set; }
		[Field(Sync = true)] 
		public YesNoType ExcludeAlreadyCounted { get; set; }
		/// <summary>
		/// AisleFrom and AisleTo are bare integers, not references, so they carry no lookup
		/// metadata.
		/// </summary>
		[Field(Sync = true)] 
		public Int32 AisleFrom { get; set; }
		[Field(Sync = true)] 
		public Int32 AisleTo { get; set; }
		/// <summary>
		/// Unlike the neighbouring flags, which use YesNoType, this one is an Int32.
		/// </summary>
		[Field(Sync = true)] 
		public Int32 ExcludeFinishedStock { get; set; }
		[Field(Sync = true)] 
		public string Notes {get;set;} = "";

		/// <summary>
		/// CycleCountID has full lookup metadata but is marked Sync = false, so it is not synced
		/// despite naming WMS_CycleCountHeader.
		/// </summary>
		[Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_WMS_CycleCountHeader", GUIDLookup = true, GUIDLookupTable = "WMS_CycleCountHeader")]
		public Int64 CycleCountID { get; set; }
		[Field(Sync = true)]
		public eStocktakeGradeType GradedStockCountEnum { get; set; }
		[Field(Sync = true)]
		public YesNoType IsFullWarehouseStocktake { get; set; }
		[Field(Sync = true)]
		public YesNoType IsFullWarehouseByPrincipal { get; set; }
		[Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_GRADE")]
		public Int64 GradeID { get; set; }
		[Field(Sync = true)]
		public YesNoType ZeroStockFlag { get; set; }
		[Field(Sync = true)]
		public DateTime ZeroStockSinceDate { get; set; }
		[Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.BIN_ACCESS")]
		public Int64 AccessRatingID { get; set; }

		// The following fields are part of the item structure. Code attempts to adhere to the "Search and Populate" rule
		// for the following fields.
		[Field(Sync = false)] 
		public String _WarehouseCode { get; set; } = "";
		[Field(Sync = false)] 
		public String _WarehouseDesc { get; set; } = "";
		[Field(Sync = false)] 
		public String _ProductGroupCode { get; set; } = "";
		[Field(Sync = false)] 
		public String _AreaCode { get; set; } = "";
		[Field(Sync = false)] 
		public String _BinLocationCode_From { get; set; } = "";
		[Field(Sync = false)] 
		public String _BinLocationCode_To { get; set; } = "";
		[Field(Sync = false)]
		public String _ProductCode { get; set; } = "";
		[Field(Sync = false)] 
		public String _PrincipalCode { get; set; } = "";
		[Field(Sync = false)] 
		public String _ReportGroupCode { get; set; } = "";
		[Field(Sync = false)] 
		public String _CustomerCode { get; set; } = "";
		[Field(Sync = false)] 
		public String _CustomerDesc { get; set; } = "";
		/// <summary>
		/// _PrevStocktakeStatusID sits beside StocktakeStatusID but is not synced.
		/// </summary>
		[Field(Sync = false)]
		public Int64 _PrevStocktakeStatusID { get; set; }
		[Field(Sync = false)]
		public bool _WarehouseSingleBin { get; set; }
		[Field(Sync = false)]
		public bool _UsePackages { get; set; }
		[Field(Sync = false)]
		public bool _DoNotCountWIP { get; set; }
		[Field(Sync = false)]
		public bool _IgnoreReceipts { get; set; }
		[Field(Sync = false)]
		public bool _DoNotPrecountFromEOMCount { get; set; }
		/// <summary>
		/// These selection lists start empty rather than null. Being unsynced, they only hold what
		/// the current process puts in them.
		/// </summary>
		[Field(Sync = false)]
		public List<Int64> ProductSelections { get; set; } = new List<Int64>();
		[Field(Sync = false)]
		public bool _AddFinStockToStocktake { get; set; }
		[Field(Sync = false)]
		public Int64 _ExistEOMStocktakeID { get; set; }
		[Field(Sync = false)]
		public List<Int64> DepartmentIDs { get; set; } = new List<Int64>();
		/// <summary>
		/// Lines has no initializer here; the constructor supplies the empty array.
		/// </summary>
		[Field(Sync = false)]
		public cls_StocktakeLine[] Lines { get; set; }
		[Field(Sync = false)]
		public List<Int64> AccessRatingSelections { get; set; } = new List<long>();

		public cls_Stocktake()
		{
			Lines = new cls_StocktakeLine[] { };
		}
	}

}
