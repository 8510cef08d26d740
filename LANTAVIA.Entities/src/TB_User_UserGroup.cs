/*
 * Value-type row that pairs a user ID with a user-group ID, and gives each ID a Use flag and a
 * string counterpart.
 */
namespace LANTAVIA.Entities
{
    public struct TB_User_UserGroup
    {
        public long ID { get; set; }
        public long UserID { get; set; }
        public long UserGroupID { get; set; }
        public bool UseAutoUserID { get; set; }
        public string AutoUserID { get; set; }
        public bool UseAutoUserGroupID { get; set; }
        public string AutoUserGroupID { get; set; }
    }
}
