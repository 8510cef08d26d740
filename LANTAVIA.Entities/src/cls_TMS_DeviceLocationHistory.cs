using System.Runtime.InteropServices;

namespace LANTAVIA.Entities;

/// <summary>
/// Exposed to COM with a late-bound dispatch interface, so renaming or retyping a public member
/// changes what COM callers see.
/// </summary>
[ClassInterface(ClassInterfaceType.AutoDispatch)]
[ComVisible(true)]
public class cls_TMS_DeviceLocationHistory : ICloneable
{
    /// <summary>
    /// Primary Key
    /// </summary>
    public long ID { get; set; }

    /// <summary>
    /// Date and Time in 15min chunk.
    /// </summary>
    public DateTime Timeslot { get; set; }

    /// <summary>
    /// Unique mobile device Id
    /// </summary>
    public string DeviceID { get; set; }

    /// <summary>
    /// User currently active on the device
    /// </summary>
    public long UserID { get; set; }

    /// <summary>
    /// Logged timestamp from mobile device
    /// </summary>
    public DateTime Timestamp { get; set; }

    /// <summary>
    /// Latitude co-ordinates for device position
    /// </summary>
    public double Latitude { get; set; }

    /// <summary>
    /// Longitude co-ordinates for device position
    /// </summary>
    public double Longitude { get; set; }

    /// <summary>
    /// Device speed in Km/h
    /// </summary>
    public double Speed { get; set; }

    /// <summary>
    /// Device course orientation
    /// </summary>
    public double Course { get; set; }

    /// <summary>
    /// Device altitude in meter
    /// </summary>
    public double Altitude { get; set; }

    /// <summary>
    /// Device accuracy distance error meter
    /// </summary>
    public double Accuracy { get; set; }

    /// <summary>
    /// Server time when data was sent and receipt by the api
    /// </summary>
    public DateTime ServerDatetime { get; set; }

    /// <summary>
    /// Device currently logged in driver
    /// </summary>
    public string DriverName { get; set; }

    /// <summary>
    /// Mobile device name
    /// </summary>
    public string DeviceName { get; set; }

    /// <summary>
    /// Requesting machine name
    /// </summary>
    public string MachineName { get; set; }

    /// <summary>
    /// Web send EventId Identifier
    /// </summary>
    public string EventID { get; set; }

    /// <summary>
    /// Webservice send image (Save in Database)
    /// </summary>
    public string ImageURL { get; set; }

    /// <summary>
    /// Timestep (Needed when multiple time steps sent )
    /// </summary>
    public int Timestep { get; set; }

    /// <summary>
    /// Shallow copy: value fields are copied, but the copy shares the same string instances, which
    /// are immutable, so the copies stay independent.
    /// </summary>
    public object Clone() => MemberwiseClone();
}
