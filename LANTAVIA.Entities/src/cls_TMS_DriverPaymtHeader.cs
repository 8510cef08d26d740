/*
 * Holds the header of a driver payment: hour and cost totals for deliveries and pickups, tax and
 * amount figures, status and audit fields. All totals are plain stored decimals, and the class
 * does not derive them from one another or from the detail lines.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_DriverPaymtHeader
{
    public long ID { get; set; }
        
    public string PaymentNo { get; set; } = "";
        
    public DateTime PaymentDate { get; set; }
        
    public long DriverID { get; set; }
        
    public decimal HourlyRate { get; set; }
        
    public decimal TotalDeliveryHours { get; set; }
        
    public decimal TotalPickupHours { get; set; }
        
    public decimal TotalDeliveryCost { get; set; }
        
    public decimal TotalPickupCost { get; set; }
        
    public string Notes { get; set; } = "";
        
    public long StatusID { get; set; }
        
    public long GLLocationID { get; set; }
        
    public long CreatedBy { get; set; }
        
    public long LastUpdatedBy { get; set; }
        
    public DateTime CreatedDate { get; set; }
        
    public DateTime LastUpdated { get; set; }
        
    public LANTAVIA.Enums.YesNoType Printed { get; set; }
        
    public decimal NetAmount { get; set; }
        
    public decimal TotalTax { get; set; }
        
    public decimal TotalAmount { get; set; }
        
    /// <summary>
    /// This has no initialiser, so it is null until lines are assigned. Each line points back to
    /// its header through DriverPaymtHeaderID.
    /// </summary>
    public cls_TMS_DriverPaymtDetail[]? Detail { get; set; }
}
