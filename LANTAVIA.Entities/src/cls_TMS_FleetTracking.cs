/*
 * Links a fleet item, depot, manifest, consignment and package with an arrival date; IsEqual
 * compares two such records.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_FleetTracking
{
    public long ID { get; set; }
    public long FleetID { get; set; }
    public long DepotID { get; set; }
    public long ManifestID { get; set; }
    public DateTime ArrivedDate { get; set; }
    public long SenderReceiverID { get; set; }
    public long ConsignmentID { get; set; }
    public long TransportPackageID { get; set; }

    /// <summary>
    /// Ignores ID, ArrivedDate and SenderReceiverID, so two arrivals that differ only in those
    /// count as equal; a null argument throws NullReferenceException.
    /// </summary>
    public bool IsEqual(cls_TMS_FleetTracking typFleetTracking)
    {
        return typFleetTracking.FleetID == FleetID && typFleetTracking.DepotID == DepotID &&
            typFleetTracking.ManifestID == ManifestID && typFleetTracking.ConsignmentID == ConsignmentID && typFleetTracking.TransportPackageID == TransportPackageID;
    }
}
