/*
 * Holds one line of a driver payment, linked to its header by DriverPaymtHeaderID. LineTotalCost
 * is stored as text and is not computed from WorkingHours and HourlyRate.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_DriverPaymtDetail
{
    public long ID { get; set; }
        
    public long DriverPaymtHeaderID { get; set; }
        
    public DateTime WorkingDate { get; set; }
        
    public double WorkingHours { get; set; }
        
    public string LineNotes { get; set; } = "";
        
    public double HourlyRate { get; set; }
        
    public string LineTotalCost { get; set; } = "";
        
    public long TypeID { get; set; }
        
    public LANTAVIA.Enums.YesNoType Override { get; set; }
}
