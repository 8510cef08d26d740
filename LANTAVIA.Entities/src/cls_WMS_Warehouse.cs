/*
 * Warehouse record bound to the WMS_Warehouse table through cls_Sync metadata; the class-level
 * attribute flags the table for sync. Each member's Field attribute says whether it syncs. Branch,
 * debtor, address and parent-warehouse IDs also name a dependant class and a GUID lookup table.
 * The constructor and initialisers give strings, contact arrays, the address and the targets list
 * non-null starting values. Monthly targets are kept in the separate cls_WMS_WarehouseTargets
 * class.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("WMS_Warehouse", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_WMS_Warehouse : cls_Sync
    {
        /// <summary>
        /// Contact arrays start empty, so they can be iterated without null checks unless null is
        /// assigned later.
        /// </summary>
        public cls_WMS_Warehouse()
        {
            TelephoneNos = Array.Empty<cls_Telephone>();
            EmailAddresses = Array.Empty<cls_Email>();
        }


        /// <summary>
        /// ID is excluded from sync yet names WMS_Warehouse as its GUID lookup table, the same
        /// table ParentWarehouseID uses.
        /// </summary>
        [cls_Sync.Field(Sync = false, GUIDLookupTable = "WMS_Warehouse")]
        public long ID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Branch", GUIDLookup = true, GUIDLookupTable = "Branch")]
        public long BranchID { get; set; }

        /// <summary>
        /// The only field here that also sets IgnoreValidation = true.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Debtor", GUIDLookup = true, GUIDLookupTable = "Debtor", IgnoreValidation = true)]
        public long DebtorID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Address", GUIDLookup = true, GUIDLookupTable = "Address")]
        public long AddressID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public string Code { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string Description { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string ContactPerson { get; set; } = "";

        /// <summary>
        /// The underscore-prefixed branch code and name are not synced and start as empty strings.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public string _BranchCode { get; set; } = "";

        [cls_Sync.Field(Sync = false)]
        public string _BranchName { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }

        [cls_Sync.Field(Sync = true)]
        public string Notes { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string UserDef1 { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string UserDef2 { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string UserDef3 { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string UserDef4 { get; set; } = "";

        [cls_Sync.Field(Sync = false)]
        public cls_Telephone[] TelephoneNos;

        [cls_Sync.Field(Sync = false)]
        public cls_Email[] EmailAddresses;

        [cls_Sync.Field(Sync = true)]
        public Int32 SingleBinProduct { get; set; }

        [cls_Sync.Field(Sync = true)]
        public Int32 InStocktake { get; set; }

        [cls_Sync.Field(Sync = true)]
        public Int32 RequireDefaultBin { get; set; }

        [cls_Sync.Field(Sync = false)]
        public long DepotID { get; set; }

        [cls_Sync.Field(Sync = false)]
        public long WIPBinLocationID { get; set; }

        [cls_Sync.Field(Sync = false)]
        public long FGBinLocationID { get; set; }

        [cls_Sync.Field(Sync = false)]
        public long ReceiptLocationID { get; set; }

        [cls_Sync.Field(Sync = false)]
        public long DespatchLocationID { get; set; }

        [cls_Sync.Field(Sync = false)]
        public long CrossDockBinLocationID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType RFBarcodeFlag { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType OperatorPickFlag { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType IsShipper { get; set; }

        /// <summary>
        /// Names this same class and table as its dependant, so it holds another warehouse record's
        /// ID; zero when unset.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse")]
        public long ParentWarehouseID { get; set; }

        /// <summary>
        /// A public field, not a property, created as a new cls_Address and not synced, while the
        /// synced AddressID sits alongside it.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public cls_Address Address = new cls_Address();

        [cls_Sync.Field(Sync = true)]
        public YesNoType UseCycleCounting { get; set; }

        [cls_Sync.Field(Sync = true)]
        public System.String LocalServerMachineName { get; set; }

        /// <summary>
        /// Starts empty and is not synced.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public List<cls_WMS_WarehouseTargets> WarehouseTargets = new List<cls_WMS_WarehouseTargets>();

        [cls_Sync.Field(Sync = false)]
        public long DropShipLocationID { get; set; }

        /// <summary>
        /// Synced although it is an Image object; null unless assigned.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public global::System.Drawing.Image WarehouseImage { get; set; }

        [cls_Sync.Field(Sync = true)]
        public long SenderReceiverID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public String OrderNumberPrefix { get; set; }

        /// <summary>
        /// A public field that starts false and is excluded from sync.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public System.Boolean _ImageHasChanged = false;

        [cls_Sync.Field(Sync = true)]
        public Int64 StkTransferAdjustmentsLocationID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public Int32 AllocationSequence { get; set; }

        [cls_Sync.Field(Sync = true)]
        public Int32 DaysInAdvance { get; set; }

        /// <summary>
        /// Left at DateTime.MinValue when never assigned.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public DateTime CutOffTime { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType AutoCreateCrossDockOrders { get; set; }

        /// <summary>
        /// Defaults to Yes; the other YesNoType members take the enum's zero value.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;
    }

    /// <summary>
    /// Per-month target figures keyed by WarehouseID and TargetMonth; no month range is enforced
    /// here.
    /// </summary>
    public class cls_WMS_WarehouseTargets
    {
        public long ID { get; set; }
        public long WarehouseID { get; set; }
        public int TargetMonth { get; set; }
        public double AvgPerSale { get; set; }
        public double ItemsPerTxn { get; set; }
        public double StoreTarget { get; set; }
    }
}
