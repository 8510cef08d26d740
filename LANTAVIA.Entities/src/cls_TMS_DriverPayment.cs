/*
 * Holds one driver payment: a payment number and date, the driver, runsheet and operating depot it
 * relates to, a reason, a double Amount, remarks, and an Active flag that defaults to Yes.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_DriverPayment
{
    public long ID { get; set; }
        
    public string PaymentNo { get; set; } = "";
        
    public DateTime PaymentDate { get; set; }
        
    public long DriverID { get; set; }
        
    public long RunsheetID { get; set; }
        
    public long OperatingDepotID { get; set; }
        
    public long ReasonID { get; set; }
        
    public double Amount { get; set; }
        
    public string Remarks { get; set; } = "";
        
    public LANTAVIA.Enums.YesNoType Active { get; set; } = LANTAVIA.Enums.YesNoType.Yes;

    public DateTime LastUpdated { get; set; }
}
