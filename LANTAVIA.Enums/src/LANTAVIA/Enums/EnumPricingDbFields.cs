namespace LANTAVIA.Enums;

/// <summary>
/// Columns of a pricing line; the member name is the column name (clsNewPricingCodeVariables
/// writes ToString("F") into the grid's column names).
/// </summary>
public enum EnumPricingDbFields
{
    PricingEffectiveDateID = 1,
    EffectiveDate = 2,
    EndDate = 3,
    ReviewDate = 4,
    QtyFrom = 5,
    QtyFromDesc = 6,
    QtyTo = 7,
    QtyToDesc = 8,
    MaximumQty = 9,
    MaximumQtyTypeDesc = 10,
    FixedValue = 11,
    ValuePerUnit = 12,
    MinimumValue = 13,
    Notes = 14,
    Comments = 15,
}
