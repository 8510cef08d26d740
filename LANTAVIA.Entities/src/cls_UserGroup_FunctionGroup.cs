/*
 * Holds a link row tying one user group to one function group; both IDs use GUIDLookup against the
 * UserGroup and FunctionGroup tables, and the row's own ID is not synced.
 */
using Newtonsoft.Json;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Table: UserGroup_FunctionGroup
    /// Link between User Groups and menu functions
    /// </summary>
    [cls_Sync.Table("UserGroup_FunctionGroup", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]        
    public class cls_UserGroup_FunctionGroup : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        /// <summary>
        /// One row holds one pairing, so several rows give a group several function groups.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_UserGroup", GUIDLookup = true, GUIDLookupTable = "UserGroup")]
        public long UserGroupID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_FunctionGroup", GUIDLookup = true, GUIDLookupTable = "FunctionGroup")]
        public long FunctionGroupID { get; set; }
    }
}
