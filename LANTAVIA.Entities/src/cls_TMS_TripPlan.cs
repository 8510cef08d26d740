/*
 * Holds a trip plan between two manifests and depots, together with its estimated and actual
 * lines. cls_TMS_TripPlan is the header: driver or casual driver, fleet, route, time estimates,
 * status, time zone, and breach flags for both plan and actual. PlanLines holds
 * cls_TMS_TripPlanEstLine rows and ActualLines holds cls_TMS_TripPlanActLine rows, and both start
 * as empty lists. Each line also names its plan through TripPlanID, which the class does not fill
 * in.
 */
namespace LANTAVIA.Entities;
    
public class cls_TMS_TripPlan
{
    public long ID { get; set; }
        
    public string TripPlanNo { get; set; } = "";
        
    public long FromManifestID { get; set; }
        
    public long ToManifestID { get; set; }
        
    public long FromDepotID { get; set; }
        
    public long ToDepotID { get; set; }
        
    public long FleetID { get; set; }
        
    public long DriverID { get; set; }
        
    public string CasualName { get; set; } = "";
        
    public LANTAVIA.Enums.YesNoType CasualApprovedFlag { get; set; }
        
    public long RouteCodeID { get; set; }
        
    public long TotalKM { get; set; }
        
    public double EstDrivingTime { get; set; }
        
    public double EstOtherTime { get; set; }
        
    public double EstTotalTripTime { get; set; }
        
    public LANTAVIA.Enums.YesNoType UseBFMFlag { get; set; }
        
    public string Notes { get; set; } = "";
        
    public long StatusID { get; set; }
        
    public long TimeZoneID { get; set; }
        
    public DateTime EstStartDateTime { get; set; }
        
    public DateTime EstFinishDateTime { get; set; }
        
    public LANTAVIA.Enums.YesNoType PrintedFlag { get; set; }
        
    public long CreatedByID { get; set; }
        
    public DateTime DateCreated { get; set; }
        
    public long LastUserID { get; set; }
        
    public DateTime LastUpdated { get; set; }
        
    public long QuestionSetID { get; set; }
        
    /// <summary>
    /// The breach flags come in plan and actual pairs, each with a Comp variant, alongside the
    /// CompliesFlag and CompCompliesFlag pair kept on every line. The class does not set these
    /// flags from the lines.
    /// </summary>
    public LANTAVIA.Enums.YesNoType PlanBreachFlag { get; set; }
        
    public LANTAVIA.Enums.YesNoType PlanCompBreachFlag { get; set; }
        
    public LANTAVIA.Enums.YesNoType ActualBreachFlag { get; set; }
        
    public LANTAVIA.Enums.YesNoType ActualCompBreachFlag { get; set; }
        
    public LANTAVIA.Enums.YesNoType FleetSleeperFlag { get; set; }
        
    public LANTAVIA.Enums.YesNoType MedLicenceOverrideFlag { get; set; }
        
    public long OverrideUserID { get; set; }

        //Extended Fields
    public string FleetRego { get; set; } = "";
        
    public bool _CasualDriver { get; set; }

    public List<cls_TMS_TripPlanEstLine> PlanLines { get; set; } = new();

    public List<cls_TMS_TripPlanActLine> ActualLines { get; set; } = new();

    public long _PreviousStatusID { get; set; }

    /// <summary>
    /// _DriverTimeZoneID and _DestTimeZoneID are held apart from TimeZoneID. Nothing here converts
    /// EstStartDateTime or EstFinishDateTime between them.
    /// </summary>
    public long _DriverTimeZoneID { get; set; }

    public long _DestTimeZoneID { get; set; }
}

public class cls_TMS_TripPlanActLine
{
    public long ID { get; set; }
        
    public long TripPlanID { get; set; }
        
    public DateTime LineTime { get; set; }
        
    public long BreakTypeID { get; set; }
        
    public double BreakLength { get; set; }
        
    public int Odometer { get; set; }
        
    public string Location { get; set; } = "";
        
    /// <summary>
    /// This flag starts at -1, as does CompCompliesFlag, while the estimate line's flags start at
    /// 0. A new actual line can therefore be told apart from one whose flag was set to 0.
    /// </summary>
    public int CompliesFlag { get; set; } = -1;
        
    public int CompCompliesFlag { get; set; } = -1;
        
    public long ReasonID { get; set; }
        
    public string Notes { get; set; } = "";
        
    public long RuleID { get; set; }
        
    public DateTime BreachTime { get; set; }

    public long PreTripAnswerID { get; set; }
        
    //Extended Fields
    public DateTime _DispLineDate { get; set; }
    /// <summary>
    /// The display date and display time are kept as two separate DateTime values next to LineTime,
    /// and the class does not keep them in step with it.
    /// </summary>
    public DateTime _DispLineTime { get; set; }
}


public class cls_TMS_TripPlanEstLine
{
    public long ID { get; set; }
        
    public DateTime LineTime { get; set; }
        
    public long BreakTypeID { get; set; }
        
    public double BreakLength { get; set; }
        
    public int CompliesFlag { get; set; }
        
    public int CompCompliesFlag { get; set; }
        
    public string Location { get; set; } = "";
        
    public long ReasonID { get; set; }
        
    public string Notes { get; set; } = "";
        
    public long TripPlanID { get; set; }
        
    public long RuleID { get; set; }
        
    public DateTime BreachTime { get; set; }

    //Extended Fields
    public DateTime _DispLineDate { get; set; }

    /// <summary>
    /// As on the actual line, the display date and time are separate DateTime values. _EndRestTime
    /// is an extra stamp that only the estimate line has.
    /// </summary>
    public DateTime _DispLineTime { get; set; }

    public DateTime _EndRestTime { get; set; }
}
