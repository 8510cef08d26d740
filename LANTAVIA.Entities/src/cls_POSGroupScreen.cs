/*
 * Links a POS screen to a POS group as a record marked for sync in the POSGroupScreen table. It
 * adds no logic beyond cls_POSAttributeBase.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	#region cls_POS
	[cls_Sync.Table("POSGroupScreen", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    /// <summary>
    /// creates POSGroupScreen class.<br></br>
    /// Name: POSGroupScreen<br></br>
    /// Description: Group Screen Class.
    /// </summary>
    public class cls_POSGroupScreen : cls_POSAttributeBase
	{
        #region Data Members

        /// <summary>
        /// Both keys are stored as long IDs. Their attributes name the dependant class and the
        /// table used for a GUID lookup.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSScreen", GUIDLookup = true, GUIDLookupTable = "POSScreen")]
        public long POSScreenID
        {
            get;
            set;
        }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSGroup", GUIDLookup = true, GUIDLookupTable = "POSGroup")]
        public long POSGroupID
        {
            get;
            set;
        }

        #endregion

    }
    #endregion
}
