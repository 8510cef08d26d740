namespace LANTAVIA.Enums;

public enum enumValueAddCalcType
{
    /// <summary>
    /// Zero means no calculation type is set.
    /// </summary>
    Undefined     = 0,
    AddPercentage = 1,
    AddFlatRate   = 2,
    // Names the callers use for the members above.
    Percent = AddPercentage, Percentage = AddPercentage, FixedPercentage = AddPercentage,
    Flat = AddFlatRate, FixedAmount = AddFlatRate,
    // Members the callers use that the list above did not hold.
    Value = 3, XeroCode = 4, Standard = 5
}
