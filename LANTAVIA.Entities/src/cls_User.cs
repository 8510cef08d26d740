/*
 * Holds one user's record, mapped to the User table by the cls_Sync Table attribute and its
 * SyncType name. Each property carries a cls_Sync Field attribute whose Sync flag separates
 * synchronised columns from local keys and display-only lookup text. Some references name a
 * DependantClass, and those pointing at other synced tables add a GUIDLookup table. Clone gives a
 * shallow copy, so the UserWarehouses list and the UserGroupID array stay shared with the source.
 */
using Newtonsoft.Json;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Holds User record data.
    /// This class is populated via the database layer.
    /// </summary>
    [cls_Sync.Table("User", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]        
    public class cls_User: cls_Sync
    {
        /// <summary>
        /// ID is flagged Sync = false, so the key itself is not among the synced fields; other
        /// records refer to users through GUIDLookup, as cls_UserGroup.ManagerID does.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        /// <summary>
        /// CountryID names a Param class as its dependant and has no GUIDLookup, like the
        /// authorisation and security level IDs below.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "Param.COUNTRY")]
        public int CountryID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string Username { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Name { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Password { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Address { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string City { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string State { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string PostCode { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Phone1 { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Phone2 { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string MobilePhone { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Fax { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Email { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Website { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public string Notes { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public YesNoType Active { get; set; }
        /// <summary>
        /// Both timestamps default to the local DateTime.Now at construction, so a freshly built
        /// object already holds its construction time.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public DateTime CreatedDateTime { get; set; } = DateTime.Now;
        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdatedDateTime { get; set; } = DateTime.Now;
        /// <summary>
        /// Warehouse and branch references are resolved through GUIDLookup against the named
        /// tables, unlike the Param references.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse")]
        public long DefaultWarehouseID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "cls_Branch", GUIDLookup = true, GUIDLookupTable = "Branch")]
        public long DefaultBranchID { get; set; }
        /// <summary>
        /// Depot, language, work centre and driver IDs are all flagged Sync = false.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long DefaultDepotID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "Param.PURCHASE_ORDER_AUTH_LEVEL")]
        public long AuthorisationLevelID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string AuthorisationCode { get; set; } = "";
        [cls_Sync.Field(Sync = true)]
        public YesNoType PDAUserFlag { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long DefaultLanguageID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "Param.SECURITY_LEVEL")]
        public long SecurityLevelID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long DefaultWorkCentreID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long DriverID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType RestrictWarehouses { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string PasswordHash { get; set; } = "";


        /// <summary>
        /// Codes and descriptions for the security level, authorisation level and country are
        /// flagged Sync = false; only their IDs above sync.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public string SecurityLevelCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string SecurityLevelDescription { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string AuthorisationLevelDescription { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string AuthorisationLevelCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string CountryDescription { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string CountryCode { get; set; } = "";



        /// <summary>
        /// List of warehouses that this user can access.
        /// </summary>
        public List<cls_UserWarehouse> UserWarehouses { get; set; } = new List<cls_UserWarehouse>();

        /// <summary>
        /// List of user Groups this user belongs to
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long[] UserGroupID { get; set; }

        /// <summary>
        /// Not synced, and false by default.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public bool _IsSuperUser { get; set; } = false;


        /// <summary>
        /// Keep track of the original username for a user, in case it is changing with this update
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public string _OrigUsername { get; set; } = "";

        /// <summary>
        /// Clone
        /// </summary>
        public cls_User Clone()
        {
            // MemberwiseClone copies field by field, so the copy shares the same UserWarehouses
            // list and UserGroupID array; UserGroupID has no initialiser and stays null until
            // assigned.
            return (MemberwiseClone() as cls_User)!;
        }
    }
}
