/*
 * One incidental charge against a fleet item and manifest, with an amount, a reference, who
 * entered and last updated it, and a YesNoType Deleted flag.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_TMS_Incidental
{
    public long ID { get; set; }
    public long TypeID { get; set; }
    public string IncidentalNo { get; set; } = "";
    public long FleetID { get; set; }
    /// <summary>
    /// Defaults to Costing, matching cls_TMS_FuelTransaction.
    /// </summary>
    public e_ManifestJobType ManifestJobType { get; set; } = e_ManifestJobType.Costing;
    public long ManifestID { get; set; }
    public DateTime TransactionDate { get; set; }
    public string Reference { get; set; } = "";
    public string Comments { get; set; } = "";
    public double Amount { get; set; }
    public long EnteredByID { get; set; }

    public long LastUpdatedByID { get; set; }
    public DateTime LastUpdated { get; set; }
    public YesNoType Deleted { get; set; }
}
