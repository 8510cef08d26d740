/*
 * One line of a service job, linked by ServiceJobID and ProcessID, carrying a referenced item's
 * ID, code and description along with rate, quantity, cost, unit, bin and employee.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_TMS_ServiceJobLine
{
    public long ID { get; set; }
    public long TypeID { get; set; }
    public long ProcessID { get; set; }
    public long ReferenceID { get; set; }
    public string ReferenceCode { get; set; } = "";
    public string ReferenceDesc { get; set; } = "";
    public string Comment { get; set; } = "";
    /// <summary>
    /// Rate, Quantity and TotalCost are stored separately and nothing here multiplies them, so
    /// TotalCost holds whatever was assigned.
    /// </summary>
    public double Rate { get; set; }
    public double Quantity { get; set; }
    public double TotalCost { get; set; }
    public double SOHQuantity { get; set; }
    public long UOMID { get; set; }
    public long Completed { get; set; }
    public long ServiceJobID { get; set; }
    public long ProdWHBatchBinID { get; set; }
    public long ItemsForAttentionID { get; set; }
    public long EmployeeID { get; set; }

    public long _BinLocationID { get; set; }
    public string _BinLocationCode { get; set; } = "";
    public YesNoType _NonInv { get; set; }
    public double _StockAvail { get; set; }
}
