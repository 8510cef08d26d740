/*
 * Describes one storage unit in a warehouse: code, local port and remote address and port,
 * carriage count and start carriage, split, lock, aisle and connection settings, active state,
 * audit fields and its carriage lines.
 */
using LANTAVIA.Entities;

namespace LANTAVIA.Entities
{
    public class cls_RMS_StorageUnit
    {
        public Int64 ID { get; set; }
        public System.String Code { get; set; } = "";
        public System.String Description { get; set; } = "";
        public Int64 WarehouseID { get; set; }
        public System.String LocalPort { get; set; } = "";
        public System.String RemoteIPAddress { get; set; } = "";
        /// <summary>
        /// RemotePort is an int while LocalPort is a string.
        /// </summary>
        public System.Int32 RemotePort { get; set; }
        public System.Int32 Carriages { get; set; }
        public System.String Notes { get; set; } = "";
        public System.DateTime LastUpdated { get; set; }
        public System.Int64 LastUpdatedBy { get; set; }
        /// <summary>
        /// Split has no initializer, so it takes the enum's zero value, while Active,
        /// ConnectionMessage and SecureUnit start as Yes.
        /// </summary>
        public LANTAVIA.Enums.YesNoType Split { get; set; }
        public System.Int32 StartCarriage { get; set; }
        public LANTAVIA.Enums.YesNoType Active { get; set; } = LANTAVIA.Enums.YesNoType.Yes;
        public System.Int32 LockedCount { get; set; }
        public LANTAVIA.Enums.YesNoType ConnectionMessage { get; set; } = LANTAVIA.Enums.YesNoType.Yes;
        public LANTAVIA.Enums.YesNoType SecureUnit { get; set; } = LANTAVIA.Enums.YesNoType.Yes;
        public System.Int32 CarriageLocked { get; set; }
        public System.Int32 AisleOpen { get; set; }
        /// <summary>
        /// Starts as an empty list; each line has a StorageUnitID field for its unit.
        /// </summary>
        public List<cls_RMS_StorageUnitLines> StorageUnitLines { get; set; } = new List<cls_RMS_StorageUnitLines>();
    }
}
