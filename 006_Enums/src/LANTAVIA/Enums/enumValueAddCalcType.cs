namespace LANTAVIA.Enums;

public enum enumValueAddCalcType
{
    /// <summary>
    /// Zero means no calculation type is set.
    /// </summary>
    Undefined     = 0,
    AddPercentage = 1,
    AddFlatRate   = 2
}
