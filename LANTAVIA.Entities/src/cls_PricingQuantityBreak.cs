/*
 * Holds one quantity-break row for the PricingQuantityBreak table; Field attributes mark which
 * properties take part in sync and which, such as ID and the underscore-prefixed values, stay
 * local.
 */
using LANTAVIA.Enums;
using static LANTAVIA.Entities.cls_Sync;

namespace LANTAVIA.Entities;

[Table("PricingQuantityBreak", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
public class cls_PricingQuantityBreak : cls_Sync, ICloneable
{
    #region " Class Properties "
    [Field(Sync = false)]
    public long ID { get; set; }
    /// <summary>
    /// Attributes tie this key to the PricingEffectiveDate table through a GUID lookup during sync.
    /// </summary>
    [Field(Sync = true, DependantClass = "cls_PricingEffectiveDate", GUIDLookup = true, GUIDLookupTable = "PricingEffectiveDate")]
    public long PricingEffectiveDateID { get; set; }
    [Field(Sync = true)]
    public decimal QtyFrom { get; set; }
    [Field(Sync = true)]
    public decimal QtyTo { get; set; }
    [Field(Sync = true)]
    public decimal FixedValue { get; set; }
    [Field(Sync = true)]
    public decimal ValuePerUnit { get; set; }

    // NON SYNC Fields
    
    [Field(Sync = false)]
    public double _PEDMaximumQty { get; set; }
    [Field(Sync = false)]
    public enumMaximumValueType _PEDMaxQtyTypeEnum { get; set; }
    [Field(Sync = false)]
    public string _SQL_ReferenceID { get; set; } = "";
    [Field(Sync = false)]
    public string _QtyToDesc { get; set; } = "";
    public object Clone()
    {
        // MemberwiseClone makes a shallow copy; the properties declared here are value types or
        // strings, so changing them on the copy leaves the original as it was.
        return MemberwiseClone();
    }
    #endregion

}
