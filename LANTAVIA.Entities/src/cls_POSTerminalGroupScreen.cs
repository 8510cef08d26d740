/*
 * Assigns a POS screen to a POS terminal group in the synchronised POSTerminalGroupScreen table.
 * The group and screen IDs sync through GUID lookups, and the group ID is stored in the
 * POSTerminalGroupID column. ID, the group name and the screen name are excluded from sync.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [Table("POSTerminalGroupScreen", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_POSTerminalGroupScreen : cls_Sync
    {
        [Field(Sync = false)]
        public Int64 ID = 0;
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSTerminalGroup", GUIDLookup = true, GUIDLookupTable = "POSTerminalGroup", DBFieldName = "POSTerminalGroupID")]
        public Int64 POSScreenGroupID = 0;
        [Field(Sync = false)]
        public String POSScreenGroupName;
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSScreen", GUIDLookup = true, GUIDLookupTable = "POSScreen")]
        public Int64 POSScreenID = 0;
        /// <summary>
        /// Passes straight through to its backing field with no checks.
        /// </summary>
        [Field(Sync = false)]
        public String ScreenName
        {
            get
            { 
                return _sScreenName; 
            }
            set
            { 
                _sScreenName = value; 
            }
        }
        private String _sScreenName;

        public cls_POSTerminalGroupScreen()
        {

        }
    }
}
