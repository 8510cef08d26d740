/*
 * Holds a delivery-cycle setting: a StartDate, a cycle length in weeks, and one YesNoType flag for
 * each weekday from Monday to Sunday. The class only stores these values and computes nothing from
 * them.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_DelivCycleSetup
{
    public long ID { get; set; }

    public DateTime StartDate { get; set; }

    public int NumCycleWeeks { get; set; }

    public LANTAVIA.Enums.YesNoType Monday_Valid { get; set; }

    public LANTAVIA.Enums.YesNoType Tuesday_Valid { get; set; }

    public LANTAVIA.Enums.YesNoType Wednesday_Valid { get; set; }

    public LANTAVIA.Enums.YesNoType Thursday_Valid { get; set; }

    public LANTAVIA.Enums.YesNoType Friday_valid { get; set; }

    public LANTAVIA.Enums.YesNoType Saturday_valid { get; set; }

    public LANTAVIA.Enums.YesNoType Sunday_valid { get; set; }

    public DateTime LastUpdated { get; set; }

    public long LastUserID { get; set; }
}
