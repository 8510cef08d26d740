/*
 * Holds the driver trip rates for a vehicle type and product under a contract: load and unload
 * rates, a per-km rate and an over-km rate, plus audit fields.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_DriverTripRate
{
    public long ID { get; set; }

    public long VehicleTypeID { get; set; }

    public long ProductID { get; set; }

    public double LoadRate { get; set; }

    public double UnloadRate { get; set; }

    public double KMrate { get; set; }

    public double KMOverRate { get; set; }

    public long UserID { get; set; }

    public DateTime LastUpdated { get; set; }

    public long ContractID { get; set; }
}
