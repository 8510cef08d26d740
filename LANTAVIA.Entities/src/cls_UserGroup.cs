/*
 * Holds a user group record mapped to the UserGroup table through cls_Sync attributes, where every
 * field except ID carries Sync = true.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Table: UserGroup
    /// User Groups Record
    /// </summary>
    [cls_Sync.Table("UserGroup", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]        
    public class cls_UserGroup: cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string Code { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Description { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Notes { get; set; } = "";
        /// <summary>
        /// New groups start active, whereas cls_User.Active has no initialiser.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;
        /// <summary>
        /// Both dates have no initialiser and default to DateTime.MinValue, unlike cls_User, which
        /// uses DateTime.Now.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public DateTime CreatedDateTime { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdatedDateTime { get; set; }
        [cls_Sync.Field(Sync = true)]
        public int IsTouchScreenGroup { get; set; }
        /// <summary>
        /// ManagerID points at a cls_User and is resolved through GUIDLookup against the User
        /// table.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public long ManagerID { get; set; }
    }
}
