/*
 * Defines the data used to place drivers, consignments and stops on a map or in a route. It covers
 * map locations with a latitude/longitude struct, per-driver consignment rows, live driver
 * positions and driver-route ordering rows. Each class implements ICloneable through
 * MemberwiseClone. Every member is a value type or an immutable string, so a clone shares no
 * mutable state with its source. Clone returns object, so callers must cast the result back. None
 * of the string properties here have initialisers, so they are null until set.
 */
namespace LANTAVIA.Entities;

public class cls_MapLocation : ICloneable
{
    public string Address { get; set; }

    public string Description { get; set; }

    public cls_Position Position { get; set; }

    public string ImageUrl { get; set; }

    public long ConsignmentID { get; set; }

    public long TransportPackageID { get; set; }

    public long ManifestID { get; set; }
        
    public long AddressID { get; set; }

    public bool IsStart { get; set; }

    public bool IsEnd { get; set; }
        
    public cls_MapLocation()
    {

    }

    /// <summary>
    /// Sets every property except ImageUrl, which stays null. The parameterless constructor leaves
    /// all strings null and Position at 0,0.
    /// </summary>
    public cls_MapLocation(string sAddress, string sDescription, cls_Position typPosition, long lConsignmentID, 
        long lTransportPackageID, long lManifestID, long lAddressID, bool bIsStart, bool bIsEnd)
    {
        Address = sAddress;
        Description = sDescription;
        Position = typPosition;
        ConsignmentID = lConsignmentID;
        TransportPackageID = lTransportPackageID;
        ManifestID = lManifestID;
        AddressID = lAddressID;
        IsStart = bIsStart;
        IsEnd = bIsEnd;
    }

    /// <summary>
    /// Position is a struct, so the copy gets its own coordinates rather than sharing them with the
    /// source.
    /// </summary>
    public object Clone()
    {
        return this.MemberwiseClone();
    }

}

/// <summary>
/// Because this is a struct, it is copied on assignment and its default value is latitude 0,
/// longitude 0. MapLocation.Position is a property, so writing loc.Position.Latitude = x does not
/// compile; assign a whole new cls_Position instead.
/// </summary>
public struct cls_Position
{
    public double Latitude { get; set; }

    public double Longitude { get; set; }

    public cls_Position(double dblLatitude, double dblLongitude)
    {
        Latitude = dblLatitude;
        Longitude = dblLongitude;
    }
}

/// <summary>
/// AutoDispatch together with ComVisible exposes this class to COM clients through a generated
/// late-bound dispatch interface. Its public member names are therefore what those clients call.
/// </summary>
[System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDispatch)]
[System.Runtime.InteropServices.ComVisible(true)]
public class cls_TMS_DriverConsignment : ICloneable
{
    public long ID { get; set; }

    public DateTime LastUpdated { get; set; }

    public int ManualOrderIndexID { get; set; }

    public int OrderNo { get; set; }

    public long ConsignmentID { get; set; }

    public string Consignment_Number { get; set; }

    public string Consignment_Reference { get; set; }

    public string CustomerReference { get; set; }

    public long ContainerID { get; set; }

    public string ContainerNo { get; set; }

    public string ContainerDescription { get; set; }

    public long TransportPackageID { get; set; }
        
    public string PackageNumber { get; set; }

    public string PackageTypeCode { get; set; }

    public string PackageTypeDesc { get; set; }

    public long ManifestID { get; set; }

    public long ManifestLineID { get; set; }

    public int ManifestType { get; set; }

    public string DeliveryPickup { get; set; }
        
    public int PickedUp { get; set; }

    public int NotDelivered { get; set; }

    public int OrderPosition { get; set; }

    public int DriverRouteOrderPosition { get; set; }

    public int DirectDeliveryFlag { get; set; }

    public long ReceiverID { get; set; }

    public long SenderID { get; set; }
            
    public string ReceiverName { get; set; }
            
    public string SenderName { get; set; }
            
    public string ReceiverAddress { get; set; }

    public string ReceiverSuburb { get; set; }

    public string ReceiverState { get; set; }

    public string ReceiverPostcode { get; set; }

    public string SenderAddress { get; set; }

    public string SenderSuburb { get; set; }

    public string SenderState { get; set; }

    public string SenderPostcode { get; set; }

    public double Latitude { get; set; }

    public double Longitude { get; set; }

    public string FullAddress { get; set; }

    public string Description { get; set; }

    public long AddressID { get; set; }

    public DateTime Arrived { get; set; }

    public bool Consolidated { get; set; }

    public object Clone()
    {
        return this.MemberwiseClone();
    }
}
	
/// <summary>
/// Exposed to COM the same way as cls_TMS_DriverConsignment. It carries one device's timestamped
/// position and speed, along with the manifest, consignment or package it is tied to.
/// </summary>
[System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDispatch)]
[System.Runtime.InteropServices.ComVisible(true)]
public class cls_TMS_DriverLocation : ICloneable
{
    public string DeviceID { get; set; }

    public long UserID { get; set; }
    public long DriverID { get; set; }
    public string DeviceName { get; set; }
    public string DriverName { get; set; }

    public DateTime Timestamp { get; set; }

    public double Latitude { get; set; }

    public double Longitude { get; set; }

    public double Speed { get; set; }

    public long PositionAge { get; set; }

    public string ImageURL { get; set; }

    public long ManifestID { get; set; }

    public string ManifestNumber { get; set; }

    public long ConsignmentID { get; set; }

    public string ConsignmentNumber { get; set; }

    public long TransportPackageID { get; set; }

    public string TransportPackageNumber { get; set; }

    public bool IsPackage { get; set; }

    public string Fleet { get; set; }

    public int TrackingStatus { get; set; }

    public string ManifestStatus { get; set; }

    public object Clone()
    {
        return this.MemberwiseClone();
    }

}

/// <summary>
/// Links a driver to one manifest line and consignment, with an OrderPosition within that route.
/// </summary>
public class cls_TMS_DriverRoute : ICloneable
{
    public long ID { get; set; }

    public long ManifestID { get; set; }

    public long DriverID { get; set; }

    public long ManifestLineID { get; set; }

    public long ConsignmentID { get; set; }

    public int ItemNo { get; set; }

    public int OrderPosition { get; set; }

    /// <summary>
    /// This is a public field, not an auto-property like its neighbours; MemberwiseClone still
    /// copies it.
    /// </summary>
    public long LastUpdatedBy;

    public DateTime LastUpdated { get; set; }

    public object Clone()
    {
        return this.MemberwiseClone();
    }
}
