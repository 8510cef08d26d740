/*
 * Defines the slip entity for the "SalesOrderBulkSlip" table and a small record that links a slip
 * to a delivery run. Every property of the slip class carries a cls_Sync.Field attribute. Most
 * reference columns are long IDs marked GUIDLookup, each with a lookup table and a DependantClass.
 * Delivery runs are held as a list of link records on the slip.
 */
using System.Collections.Generic;
using System.Data;
using LANTAVIA;
using System.Text.Json.Serialization;
using LANTAVIA.Enums;
using Newtonsoft.Json.Linq;
using System;

namespace LANTAVIA.Entities
{
	[cls_Sync.Table( "SalesOrderBulkSlip", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
	public class cls_SalesOrderBulkSlip : cls_Sync
	{
        /// <summary>
        /// ID is marked Sync = false, like the underscore-prefixed members and DeliveryRuns; every
        /// other property here is Sync = true.
        /// </summary>
        [cls_Sync.Field( Sync = false)]
        public long ID { get; set; }

		[cls_Sync.Field( Sync = true)] 
        public DateTime DateCreated { get; set; }

		[cls_Sync.Field( Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User" ) ]
		public long CreatedByID { get; set; }

		[cls_Sync.Field( Sync = true, DependantClass = "LANTAVIA.Entities.cls_Debtor", GUIDLookup = true, GUIDLookupTable = "Debtor") ]
		public long CustomerID { get; set; }

		[cls_Sync.Field( Sync = true) ]
		public DateTime DateWanted { get; set; }

		/// <summary>
		/// Only WarehouseID sets FilterName, and its value "WarehouseId" differs in case from the
		/// property name.
		/// </summary>
		[cls_Sync.Field( Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse", FilterName = "WarehouseId")]
		public long WarehouseID { get; set; }

		/// <summary>
		/// ManifestID has no GUIDLookup or DependantClass, unlike the other ID columns.
		/// </summary>
		[cls_Sync.Field( Sync = true) ]
		public long ManifestID { get; set; }

		[cls_Sync.Field( Sync = true) ]
		public int PrintNumber { get; set; }

		[cls_Sync.Field( Sync = true) ]
		public YesNoType PrintNeededFlag { get; set; }

		[cls_Sync.Field( Sync = true) ]
		public int ManifestCounter { get; set; }

		[cls_Sync.Field( Sync = true) ]
		public YesNoType ShortPickFlag { get; set; }

		[cls_Sync.Field( Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User") ]
		public long LastUserID { get; set; }

		[cls_Sync.Field( Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_WHArea", GUIDLookup = true, GUIDLookupTable = "WMS_WHArea") ]
		public long WarehouseAreaID { get; set; }

		[cls_Sync.Field( Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product") ]
		public long ProductID { get; set; }

		[cls_Sync.Field( Sync = true, DependantClass = "LANTAVIA.Entities.cls_TMS_Subcontractor", GUIDLookup = true, GUIDLookupTable = "TMS_Subcontractor") ]
		public long CarrierID { get; set; }


        /// <summary>
        /// Both LinesTypeID and StatusID look up the PARAM table, and their DependantClass names a
        /// parameter group rather than an entity class.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.ORDER_LINES_TYPE")]
        public long LinesTypeID { get; set; }

		[cls_Sync.Field( Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User") ]
		public long AssignedToID { get; set; }

		[cls_Sync.Field( Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.SALES_ORDER_PHYSICAL_STATUS" ) ]
		public long StatusID { get; set; }

        /// <summary>
        /// The empty-string default means a new slip never reads null here until it is assigned.
        /// </summary>
        [cls_Sync.Field( Sync = true )]
        public string SlipNumber { get; set; } = "";

		[cls_Sync.Field(Sync = false) ]
		public bool _AllowPartialPicks { get; set; }
       
        [cls_Sync.Field(Sync = false)]
		public bool _OverPickStock { get; set; }

		/// <summary>
		/// This has no initializer, so it starts null, unlike SlipNumber.
		/// </summary>
		[cls_Sync.Field(Sync = false)]
		public string _DeliveryRunCodes { get; set; }

        /// <summary>
        /// Starts as an empty list, so runs can be added to a new slip without a null check.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public List<cls_SalesOrderBulkSlipDelivRun> DeliveryRuns { get; set; } = new List<cls_SalesOrderBulkSlipDelivRun>();
    }

    /// <summary>
    /// Holds the slip ID and delivery run ID as one pair; it neither derives from cls_Sync nor
    /// carries its attributes.
    /// </summary>
    public class cls_SalesOrderBulkSlipDelivRun
    {
        public long ID { get; set; }
        public long SalesOrderBulkSlipID { get; set; }

        public long DeliveryRunID { get; set; }

    }

}
