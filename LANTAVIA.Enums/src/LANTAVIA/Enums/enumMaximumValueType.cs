namespace LANTAVIA.Enums;

public enum enumMaximumValueType
{
    /// <summary>
    /// Zero is the default, so an unset value reads as Infinite.
    /// </summary>
    Infinite    = 0,
    Limited     = 1,
    Capped      = 2,
    // Names the callers use for the members above.
    MaxSalesOrderQty = Limited, CapMaxSalesOrderQtyAt = Capped, None = Infinite
}
