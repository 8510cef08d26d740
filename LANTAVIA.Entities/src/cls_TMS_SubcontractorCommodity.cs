/*
 * Describes a commodity assigned to a subcontractor for a debtor, with a quantity range, a
 * preferred-carrier flag and audit stamps, and lists further commodities in Combinations.
 * Combinations is a public field rather than a property, so code that reflects over properties
 * alone does not see it.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_TMS_SubcontractorCommodity
{
    public long ID { get; set; }
    public long SubcontractorID { get; set; }
    public long CommodityID { get; set; }
    public long DebtorID { get; set; }
    public double MinQuantity { get; set; }
    public double MaxQuantity { get; set; }
    public YesNoType PreferredCarrierFlag { get; set; }
    public YesNoType Active { get; set; } = YesNoType.Yes;
    public DateTime EnteredDate { get; set; }
    public DateTime LastUpdated { get; set; }
    public long LastUserID { get; set; }
    public long EnteredByID { get; set; }

    /*
     * List of Subcontractor Commodity Lines
     */
    public List<cls_TMS_SubcontractorCommodityCombination> Combinations = new();
}
