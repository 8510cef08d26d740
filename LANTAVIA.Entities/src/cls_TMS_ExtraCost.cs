/*
 * Holds an extra-cost code with its GL account, default unit of measure, pricing code and
 * fuel-levy flag. Unlike cls_ExtraCharge, it has no cls_Sync attributes and does not derive from
 * cls_Sync.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_ExtraCost
{
    public long ID { get; set; }
        
    public string Code { get; set; } = "";
        
    public string Description { get; set; } = "";
        
    public LANTAVIA.Enums.YesNoType Active { get; set; } = LANTAVIA.Enums.YesNoType.Yes;
        
    public long GLAccountID { get; set; }
        
    public DateTime LastUpdated { get; set; }
        
    public long LastUpdatedUserID { get; set; }
        
    public LANTAVIA.Enums.YesNoType NonEditable { get; set; }
        
    public long DefaultUOMID { get; set; }
        
    public long PricingCodeID { get; set; }
        
    public LANTAVIA.Enums.YesNoType ApplyFuelLevy { get; set; }
}
