#region using
using LANTAVIA.Enums;
using System;
#endregion

namespace LANTAVIA.Entities
{
  /// <summary>Class_ENTITY - WMS_ProdWHBatchBin</summary>
  public class cls_WMS_ProdWHBatchBin
  {
    #region ENTITY_FIELDS

    /// <summary>Comment</summary>
    public long ID { get; set; }
    /// <summary>Comment</summary>
    public long PrincipalID { get; set; }
    /// <summary>Comment</summary>
    public long ProductID { get; set; }
    /// <summary>Comment</summary>
    public long WarehouseID { get; set; }
    /// <summary>Comment</summary>
    public long BinLocationID { get; set; }
    /// <summary>Comment</summary>
    public long GradeID { get; set; }
    /// <summary>Comment</summary>
    public string Serial_Batch { get; set; } = "";
    /// <summary>Comment</summary>
    public double SOHQty { get; set; }
    /// <summary>Comment</summary>
    public double ReservedQty { get; set; }
    /// <summary>Comment</summary>
    public DateTime LastMovement { get; set; }
    /// <summary>Comment</summary>
    public DateTime LastStocktake { get; set; }
    /// <summary>Comment</summary>
    public DateTime UseByDate { get; set; }
    /// <summary>Comment</summary>
    public DateTime MfgDate { get; set; }
    /// <summary>Comment</summary>
    public int Active { get; set; }
    /// <summary>Comment</summary>
    public YesNoType InStockTake { get; set; }
    /// <summary>Comment</summary>
    public DateTime LastReceiptDate { get; set; }
    /// <summary>Comment</summary>
    public long StockNotesID { get; set; }
    /// <summary>Comment</summary>
    public long _PackageID { get; set; }
    /// <summary>Comment</summary>
    public long _OrderUOMID { get; set; }
    /// <summary>Comment</summary>
    public decimal _OrderUOMQuantity { get; set; }
    /// <summary>Comment</summary>
    public string _StockNotesText { get; set; } = "";

    #endregion
  }
}
