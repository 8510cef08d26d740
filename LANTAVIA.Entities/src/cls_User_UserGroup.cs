/*
 * Sync entity that links a user to a user group through GUID lookups on the User and UserGroup
 * tables. The Table attribute gives SyncType as lantaviaSync.cls_Sync.
 */
namespace LANTAVIA.Entities
{
    /// <summary>
    /// Business entity class that maps the [User_UserGroup] table
    /// </summary>
    [cls_Sync.Table("User_UserGroup", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]
    public class cls_User_UserGroup : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        /// <summary>
        /// Only this link sets IgnoreValidation. Both dependant class names here leave out the
        /// namespace that cls_CompanyInfo writes in full.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "cls_User", GUIDLookup = true, GUIDLookupTable = "User", IgnoreValidation = true)]
        public long UserID { get; set; }
		
		[cls_Sync.Field(Sync = true, DependantClass = "cls_UserGroup", GUIDLookup = true, GUIDLookupTable = "UserGroup")]
        public long UserGroupID { get; set; }


		public cls_User_UserGroup()
        {

        }
        

    }

}
