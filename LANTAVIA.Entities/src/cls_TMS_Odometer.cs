/*
 * One odometer unit fitted to a fleet item, with install and retire dates and kilometre readings,
 * an Offset, and an underscore-prefixed new reading.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_Odometer
{
    public long ID { get; set; }
    public long FleetID { get; set; }
    public DateTime InstallDate { get; set; }
    public int InstallOdomKms { get; set; }
    public int Offset { get; set; }
    public DateTime RetiredDate { get; set; }
    public int RetireOdomKms { get; set; }

    public int _NewOdomKms { get; set; }
}
