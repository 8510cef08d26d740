/*
 * A plain data record tying a FleetID to an AvailDate, depot, product and vehicle type by long
 * IDs, with Reason text and two underscore-prefixed date bounds.
 */
namespace LANTAVIA.Entities;

public class cls_FleetAvailable
{
    public long ID { get; set; }
    public long FleetID { get; set; }
    public DateTime AvailDate { get; set; }
    public long OperDepotID { get; set; }
    public long ProductID { get; set; }
    public long VehicleTypeID { get; set; }
    public long AvailableID { get; set; }
    public long FromID { get; set; }
    public string Reason { get; set; } = "";
    public DateTime _FromDate { get; set; }
    public DateTime _ToDate { get; set; }
}
