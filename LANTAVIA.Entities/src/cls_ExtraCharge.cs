/*
 * Describes one extra-charge record. The cls_Sync.Table attribute names the ExtraCharge table with
 * IsSync set, and the Field attributes flag each property for sync. Every property except ID
 * carries Sync = true, so the record key is the only value left out of syncing.
 */
namespace LANTAVIA.Entities;

[cls_Sync.Table("ExtraCharge", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
public class cls_ExtraCharge : cls_Sync
{
    [cls_Sync.Field(Sync = false)]
    public long ID { get; set; }
        
    [cls_Sync.Field(Sync = true)]
    public long GLAccountID { get; set; }
        
    [cls_Sync.Field(Sync = true)]
    public long TypeID { get; set; }
        
    [cls_Sync.Field(Sync = true)]
    public DateTime LastUpdated { get; set; }
        
    [cls_Sync.Field(Sync = true)]
    public long LastUpdatedUserID { get; set; }
        
    [cls_Sync.Field(Sync = true)]
    public LANTAVIA.Enums.YesNoType NonEditable { get; set; }
        
    [cls_Sync.Field(Sync = true)]
    public LANTAVIA.Enums.YesNoType ApplyFuelLevy { get; set; }
        
    [cls_Sync.Field(Sync = true)]
    public LANTAVIA.Enums.YesNoType ApplyToMinimum { get; set; }
        
    /// <summary>
    /// This field also carries a GUID lookup against the PARAM table, with DependantClass naming
    /// Param.PRICING_CODE. The other long IDs above carry none of these lookup settings.
    /// </summary>
    [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRICING_CODE")]
    public long PricingCodePID { get; set; }
        
    [cls_Sync.Field(Sync = true)]
    public LANTAVIA.Enums.YesNoType UseCostCentreFlag { get; set; }
        
    [cls_Sync.Field(Sync = true)]
    public LANTAVIA.Enums.YesNoType ManualServiceFlag { get; set; }
        
    //Extended Fields
    [cls_Sync.Field(Sync = true)]
    public string Code { get; set; } = "";
        
    [cls_Sync.Field(Sync = true)]
    public string Description { get; set; } = "";
        
    [cls_Sync.Field(Sync = true)]
    public LANTAVIA.Enums.YesNoType Active { get; set; } = LANTAVIA.Enums.YesNoType.Yes;
}
