/*
 * Holds one accident case with policy details, the vehicle and driver by ID and by text, the other
 * party, file open and close dates, and claim costs. It also carries an array of
 * cls_TMS_AccidentLine expense lines, which link back through AccidentID and start null.
 * OurClaimCost and ThirdPartyCost are stored figures, not sums of those lines.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_TMS_Accident
{
    public long ID { get; set; }
    public string AccidentNumber { get; set; } = "";
    public long PolicyTypeID { get; set; }
    public string PolicyNumber { get; set; } = "";
    public string Reference { get; set; } = "";
    public long FleetID { get; set; }
    public string FleetRegistration { get; set; } = "";
    public long DriverID { get; set; }
    public string DriverName { get; set; } = "";
    public string AccLocation { get; set; } = "";
    public string AccShDesc { get; set; } = "";
    public YesNoType DriverAtFault { get; set; }
    public DateTime AccDate { get; set; }
    public DateTime FileOpenDate { get; set; }
    public DateTime FileClosedDate { get; set; }
    public long StatusID { get; set; }
    public string OtherDriverName { get; set; } = "";
    public string OtherVehicleRegistration { get; set; } = "";
    public string OtherReferenceNo { get; set; } = "";
    public string Comments { get; set; } = "";
    public double OurClaimCost { get; set; }
    public double ThirdPartyCost { get; set; }
    public DateTime LastUpdated { get; set; }
    /// <summary>
    /// Unlike the other strings in this class it has no initializer, so it starts null.
    /// </summary>
    public string ThirdPartyClaimNo { get; set; }
    public bool _AutoNumber { get; set; }
    public cls_TMS_AccidentLine[] AccidentLines { get; set; }
}
