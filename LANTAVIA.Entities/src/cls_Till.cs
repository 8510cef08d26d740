/*
 * Describes a till for the Till table as a syncable cls_Sync entity. Every property except ID and
 * _TillRegisterID is marked Sync = true. Each long reference to another record carries GUIDLookup
 * settings naming the lookup table and the dependent class. The class holds only data and a
 * parameterless constructor, so handling these fields depends on cls_Sync and the attribute
 * metadata.
 */
using System;

namespace LANTAVIA.Entities;


[cls_Sync.Table("Till", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
public class cls_Till : cls_Sync
{
    #region PROPERTIES

    /// <summary>
    /// ID is kept out of sync (Sync = false), while references to other rows are given GUIDLookup
    /// settings instead.
    /// </summary>
    [cls_Sync.Field(Sync = false)] public long ID { get; set; }


    [cls_Sync.Field(Sync = true)] public string Code { get; set; } = "";
    [cls_Sync.Field(Sync = true)] public string Description { get; set; } = "";
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_FMS_BankAccount", GUIDLookup = true, GUIDLookupTable = "FMS_BankAccount")]  public long BankAccountID { get; set; }
    [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.SALES_RECEIPT_PRINTER")]  public long PrinterID { get; set; }
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_ComPortCommands", GUIDLookup = true, GUIDLookupTable = "ComPortCommands")]  public long CashDrawerID { get; set; }
    [cls_Sync.Field(Sync = true)] public double CashBalance { get; set; }
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_ComPortCommands", GUIDLookup = true, GUIDLookupTable = "ComPortCommands")]  public long CutPaperID { get; set; }
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]  public long UserID { get; set; }
    [cls_Sync.Field(Sync = true)] public LANTAVIA.Enums.YesNoType Active { get; set; } = Enums.YesNoType.Yes;
    [cls_Sync.Field(Sync = true)] public DateTime LastUpdated { get; set; }
    [cls_Sync.Field(Sync = true)] public DateTime Created { get; set; }
    /// <summary>
    /// Only WarehouseID sets FilterName, exposing it under the name WarehouseId.
    /// </summary>
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse", FilterName = "WarehouseId")] public long WarehouseID { get; set; }
    /// <summary>
    /// BankAccountID and PettyCashBankAccountID both reference FMS_BankAccount rows with the same
    /// lookup settings.
    /// </summary>
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_FMS_BankAccount", GUIDLookup = true, GUIDLookupTable = "FMS_BankAccount")] public long PettyCashBankAccountID { get; set; }
    /// <summary>
    /// Marked Sync = false and carries no lookup settings, unlike the other ID references.
    /// </summary>
    [cls_Sync.Field(Sync = false)] public long _TillRegisterID { get; set; }
    #endregion

    #region CONSTRUCTORS
    public cls_Till()
    {
    }
    #endregion
}
