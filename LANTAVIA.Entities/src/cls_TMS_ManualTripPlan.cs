/*
 * Holds a manually planned trip between two depots for one manifest, driver and fleet, with
 * distance, estimated times and audit fields. Its lines are kept in _PlanLines, and
 * _PlanLinesToDelete is a second list of the same line type. Both lists start empty, so callers
 * can add to them without a null check.
 */
namespace LANTAVIA.Entities;
    
public class cls_TMS_ManualTripPlan
{
    public long ID { get; set; }
        
    public string TripPlanNo { get; set; } = "";
        
    public long ManifestID { get; set; }
        
    public long RouteCodeID { get; set; }
        
    public long FromDepotID { get; set; }
        
    public long ToDepotID { get; set; }
        
    public long FleetID { get; set; }
        
    public long DriverID { get; set; }
        
    public string Notes { get; set; } = "";
        
    public decimal TotalKm { get; set; }
        
    public decimal EstimatedDrivingTime { get; set; }
        
    public decimal EstimatedOtherTime { get; set; }
        
    public decimal EstimatedTotalTripTime { get; set; }
        
    public long StatusID { get; set; }
        
    public long TimeZoneID { get; set; }
        
    public DateTime EstimatedStartDateTime { get; set; }
        
    public DateTime EstimatedFinishDateTime { get; set; }
        
    public long CreatedByID { get; set; }
        
    public DateTime DateCreated { get; set; }
        
    public long LastUpdatedByID { get; set; }
        
    public DateTime LastUpdated { get; set; }
        /// <summary>
        /// Held separately from TimeZoneID; the class does not derive either value from the other.
        /// </summary>
        public long _DriverTimeZoneID { get; set; }

    public List<cls_TMS_ManualTripPlanLine> _PlanLines { get; set; } = new();
    public List<cls_TMS_ManualTripPlanLine> _PlanLinesToDelete { get; set; } = new();
}
