/*
 * One expense line of an accident, linked by AccidentID; Cost and RecoupedCost are separate stored
 * doubles, and no net figure is computed.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_AccidentLine
{
    public long ID { get; set; }
    public long AccidentID { get; set; }
    public string AccFileLineNo { get; set; } = "";
    public string Description { get; set; } = "";
    public DateTime ExpenseDate { get; set; }
    public double Cost { get; set; }
    public double RecoupedCost { get; set; }
    public string Comment { get; set; } = "";
}
