namespace LANTAVIA.Entities;

/// <summary>
/// Maps a driver to a GPS driver ID within a fleet.
/// </summary>
public class cls_TMS_GPSDriver
{
    public long ID { get; set; }
    public long DriverID { get; set; }
    public long GPSDriverID { get; set; }
    public long FleetID { get; set; }

    /* Fields to return original values on an update */

    public long _OrigFleetID { get; set; }
}
