/*
 * Holds one batch record for a product in a warehouse: its serial or batch code, its dates, its
 * stock quantities and its grade and note lookups. ToString turns the record into display text,
 * either the bare Serial_Batch or a comma-joined summary when _UseConcatDesc is set.
 */
#region using
using LANTAVIA.Enums;
using System;
#endregion

namespace LANTAVIA.Entities
{
  /// <summary>Class_ENTITY - WMS_ProdWHBatch</summary>
  public class cls_WMS_ProdWHBatch
  {
    #region ENTITY_FIELDS

    /// <summary>Comment</summary>
    public long ID { get; set; }
    /// <summary>Comment</summary>
    public string Serial_Batch { get; set; } = "";
    /// <summary>Comment</summary>
    public long PrincipalID { get; set; }
    /// <summary>Comment</summary>
    public long WarehouseID { get; set; }
    /// <summary>Comment</summary>
    public long ProductID { get; set; }
    /// <summary>Comment</summary>
    public long GradeID { get; set; }
    /// <summary>Comment</summary>
    public DateTime UseByDate { get; set; }
    /// <summary>Comment</summary>
    public DateTime MfgDate { get; set; }
    /// <summary>Comment</summary>
    public double SOHQty { get; set; }
    /// <summary>Comment</summary>
    public double CommittedQty { get; set; }
    /// <summary>Comment</summary>
    public double OnOrderQty { get; set; }
    /// <summary>Comment</summary>
    public double InTransitQty { get; set; }
    /// <summary>Comment</summary>
    public double WIPQty { get; set; }
    /// <summary>Comment</summary>
    public YesNoType Active { get; set; } = YesNoType.Yes;
    /// <summary>Comment</summary>
    public long StockNotesID { get; set; }
    /// <summary>Comment</summary>
    public string _GradeCode { get; set; }
    /// <summary>Comment</summary>
    public string _StockNotesText { get; set; } = "";

    /// <summary>Comment</summary>
    public string _GradeDescription { get; set; }

    #endregion

    #region Public Override

    /// <summary>
    /// Builds the display text by appending each part that is present, so the result has no empty
    /// segments.
    /// </summary>
    public override string ToString()
    {
      try
      {
        if (_UseConcatDesc)
        {
          string sDesc = "";

          sDesc = this.Serial_Batch;

          // Year > 1 treats the default DateTime, whose year is 1, as an unset date and leaves it
          // out.
          if (this.UseByDate.Year > 1)
          {
            // A comma is added only when earlier text exists. For example, an empty Serial_Batch
            // with only _GradeCode "A" gives "Grade:A", while Serial_Batch "B1" gives
            // "B1,Grade:A".
            if (!String.IsNullOrEmpty(sDesc))
            {
              sDesc += ",";
            }

            sDesc += "UseBy:" + this.UseByDate.ToString("dd/MM/yyyy");
          }
          if (this.MfgDate.Year > 1)
          {
            if (!String.IsNullOrEmpty(sDesc))
            {
              sDesc += ",";
            }

            sDesc += "Mfg:" + this.MfgDate.ToString("dd/MM/yyyy");
          }

          if (!String.IsNullOrEmpty(_GradeCode))
          {
            if (!String.IsNullOrEmpty(sDesc))
            {
              sDesc += ",";
            }

            sDesc += "Grade:" + _GradeCode;
          }

          return sDesc;
        }
        else
        {
          return this.Serial_Batch;
        }
      }
      catch (Exception)
      { }
      // Reached only if an exception was swallowed, so callers can get null here.
      return null;
    }

    /// <summary>
    /// A bool field defaults to false, so ToString returns Serial_Batch alone until this is set.
    /// </summary>
    public bool _UseConcatDesc;

    #endregion
  }
}
