/*
 * Entity for a web user's password request, recorded by ID, web user, request GUID and time. Its
 * Table attribute sets IsSync to false, and every member declared here is marked Sync=false.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Business entity class that maps the [WebUserPasswordRequest] table
    /// </summary>
    [cls_Sync.Table("WebUserPasswordRequest", IsSync = false, SyncType = "lantaviaSync.cls_Sync")]
    public class cls_WebUserPasswordRequest : cls_Sync
    {

        #region ----- Properties -----

        [cls_Sync.Field(Sync = false)] 
        public long ID { get; set; }

        [cls_Sync.Field(Sync = false)]
		public long WebUserID { get; set; }

        /// <summary>
        /// Separate from the inherited GUID, which still carries Sync=true and SyncKey from
        /// cls_Sync.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public Guid RequestID { get; set; }

		[cls_Sync.Field(Sync = false)]
		public DateTime RequestDateTime { get; set; }
		#endregion
		#region ----- Constructors -----

		public cls_WebUserPasswordRequest()
        {
            

        }

        #endregion


    }

}
