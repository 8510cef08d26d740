#region using
using LANTAVIA.Enums;
using System;
#endregion

namespace LANTAVIA.Entities
{
  /// <summary>Class_ENTITY - WMS_StockAdjustment</summary>
  [cls_Sync.Table("WMS_StockAdjustment", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
  public class cls_WMS_StockAdjustment : cls_Sync
  {
    #region ENTITY_FIELDS

    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = false)]
    public long ID { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse", FilterName = "WarehouseId")]
    public long WarehouseID { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true)]
    public DateTime AdjustmentDate { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true)]
    public DateTime DateCreated { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
    public long CreatedByID { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Principal", GUIDLookup = true, GUIDLookupTable = "WMS_Principal")]
    public long PrincipalID { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
    public long ProductID { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true)]
    public DateTime ActualAdjustmentDate { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true)]
    public string AdjustmentNo { get; set; } = "";

    #endregion
  }
}
