#region using
using LANTAVIA.Enums;
using System;
#endregion

namespace LANTAVIA.Entities
{
  /// <summary>Class_ENTITY - WMS_StockDistribution</summary>
  [cls_Sync.Table("WMS_StockDistribution", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
  public class cls_WMS_StockDistribution : cls_Sync
  {
    #region ENTITY_FIELDS

    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = false)]
    public long ID { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
    public long ProductID { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true)]
    public int DocumentType { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true)]
    public long DocumentID { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true)]
    public DateTime DocumentDate { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true)]
    public double DistributedAmount { get; set; }
    /// <summary>Comment</summary>
    [cls_Sync.Field(Sync = true)]
    public int NeedsRedistributionFlag { get; set; }

    #endregion
  }
}
