#region using
using LANTAVIA.Enums;
#endregion

namespace LANTAVIA.Entities
{
  /// <summary>Class_ENTITY - WMS_StockAdjustmentLine</summary>
  [cls_Sync.Table("WMS_StockAdjustmentLine", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
  public class cls_WMS_StockAdjustmentLine : cls_Sync
  {
    #region ENTITY_FIELDS

    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = false)]
    public long ID { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_StockAdjustment", GUIDLookup = true, GUIDLookupTable = "WMS_StockAdjustment")]
    public long StockAdjustmentID { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true)]
    public double ProductCost { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_StockTransaction", GUIDLookup = true, GUIDLookupTable = "WMS_StockTransaction")]
    public long StockTransactionID { get; set; }

    #endregion
  }
}
