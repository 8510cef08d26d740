/*
 * One timed entry of a work diary. It holds the odometer, vehicle, trip and manifest links,
 * location, working and breach flags, and rule and reason IDs. It also holds GPS-sourced
 * counterparts with their event time range and type.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_WorkDiaryLine
{
    public long ID { get; set; }
    public long WorkDiaryID { get; set; }
    public DateTime LineTime { get; set; }
    public int Odometer { get; set; }
    public long FleetID { get; set; }
    public long TripPlanID { get; set; }
    public long ManifestID { get; set; }
    /// <summary>
    /// Location, RegistrationNo and GPSLocation are nullable strings that start empty, so null
    /// appears only if a caller assigns it.
    /// </summary>
    public string? Location { get; set; } = "";
    public int WorkingFlag { get; set; }
    public int BreachFlag { get; set; }
    public int CompBreachFlag { get; set; }
    public long RuleID { get; set; }
    public long ReasonID { get; set; }
    public long PreTripAnswerID { get; set; }
    public string? RegistrationNo { get; set; } = "";
    public long NonCompReasonID { get; set; }
    public int GPSWorkingFlag { get; set; } = -1;      // 0=NoWorking, 1=Working, -1=Not Entered
    public int GPSOdometer { get; set; }
    public string? GPSLocation { get; set; } = "";
    public int ManualEditFlag { get; set; }         // 1=Manually Edited 
    // GPS Event time range and type. Used for record grouping
    public DateTime GPSLineStartTime { get; set; }
    public DateTime GPSLineEndTime { get; set; }
    public eDataEventType GPSLineType { get; set; }

    public string Notes { get; set; } = "";

    /// <summary>
    /// cls_TMS_WorkDiary.Clone calls this for each line, so a cloned diary gets its own line
    /// objects rather than sharing the original's.
    /// </summary>
    public cls_TMS_WorkDiaryLine Clone() => (cls_TMS_WorkDiaryLine)MemberwiseClone();

}
