/*
 * Sync entity for an error-log entry holding the user, time, message and source. Its Table
 * attribute gives SyncType as lantaviaSync.cls_Sync, where cls_Address and cls_Email give
 * LANTAVIA.Entities.cls_Sync.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Error Log business entity class that maps the [ErrorLog] table
    /// </summary>
    [cls_Sync.Table("ErrorLog", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]
    public class cls_Error : cls_Sync
    {

        #region ----- Attribute -----
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        /// <summary>
        /// Links to the User table through a GUID lookup, with cls_User as the dependant class.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public long UserID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime LogWhen { get; set; }

        /// <summary>
        /// DBFieldName names the column Error while the property is called ErrorMsg.
        /// </summary>
        [cls_Sync.Field(Sync = true, DBFieldName = "Error")]
        public string ErrorMsg { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string Source { get; set; } = "";

        //Extra Attributes (potential database fields)
        [cls_Sync.Field(Sync = false)]
        public string _UserName { get; set; } = "";
        #endregion
        #region ----- Constructors -----
        public cls_Error()
        {
            

        }
        #endregion


    }
}
