/*
 * Links a machine, identified by machine name and friendly name, to a POS terminal group and a
 * till in the synchronised POSTerminalGroupMachine table. Both the group and till IDs sync through
 * GUID lookups. The group ID is stored in the POSTerminalGroupID column.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [Table("POSTerminalGroupMachine", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_POSTerminalGroupMachine : cls_Sync
    {
        [Field(Sync = false)]
        public Int64 ID = 0;
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSTerminalGroup", GUIDLookup = true, GUIDLookupTable = "POSTerminalGroup", DBFieldName = "POSTerminalGroupID")]
        public Int64 POSScreenGroupID = 0;
        [Field(Sync = true)]
        public String MachineName = null;
        [Field(Sync = true)]
        public String FriendlyName = null;
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Till", GUIDLookup = true, GUIDLookupTable = "Till")]
        public Int64 TillID = 0;
        [Field(Sync = true)]
        public YesNoType Active = YesNoType.Yes;
        /// <summary>
        /// Starts as an empty cls_Till; nothing here fills it from TillID.
        /// </summary>
        [Field(Sync = false)]
        public cls_Till Till = new cls_Till();

        public cls_POSTerminalGroupMachine()
        {

        }
    }
}
