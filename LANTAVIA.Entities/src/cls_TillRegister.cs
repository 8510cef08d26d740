/*
 * Stores a till register entry in the TillRegister table as a syncable cls_Sync entity. TillID
 * points at a cls_Till row through a GUID lookup on the Till table, alongside the user, the time
 * and the machine name.
 */
using System;

namespace LANTAVIA.Entities;

[cls_Sync.Table("TillRegister", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
public class cls_TillRegister : cls_Sync
{
    #region PROPERTIES

    [cls_Sync.Field(Sync = false)] public long ID { get; set; }


    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Till", GUIDLookup = true, GUIDLookupTable = "Till")] public long TillID { get; set; }
    [cls_Sync.Field(Sync = true)] public DateTime RegisterDateTime { get; set; }
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")] public long UserID { get; set; }
    /// <summary>
    /// Unlike its neighbours, EmployeeID has no Field attribute, so no sync settings are declared
    /// for it.
    /// </summary>
    public long EmployeeID { get; set; }
    [cls_Sync.Field(Sync = true)] public string MachineName { get; set; } = "";
    [cls_Sync.Field(Sync = true)] public LANTAVIA.Enums.YesNoType Active { get; set; } = Enums.YesNoType.Yes;
    #endregion

    #region CONSTRUCTORS
    public cls_TillRegister()
    {
    }
    #endregion

}
