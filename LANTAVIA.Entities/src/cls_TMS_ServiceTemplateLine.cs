/*
 * One line of a service template, holding a referenced item with its code and description, rate,
 * quantity, cost, unit and process; it has the same member set as cls_TMS_ServiceScheduleLine.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_TMS_ServiceTemplateLine
{
    public long ID { get; set; }
    public long TypeID { get; set; }
    public long ProcessID { get; set; }
    /// <summary>
    /// Starts empty here, whereas ReferenceCode on the schedule line starts null.
    /// </summary>
    public string ReferenceCode { get; set; } = "";
    public long ReferenceID { get; set; }
    public string ReferenceDesc { get; set; } = "";
    public string Comment { get; set; } = "";
    public double Rate { get; set; }
    public double Quantity { get; set; }
    public double TotalCost { get; set; }
    public long UOMID { get; set; }
    public long HeaderID { get; set; } // Used when adding to a Template

    public YesNoType _IsAddedTemplate { get; set; }
    public string _UOMCode { get; set; } = "";
}
