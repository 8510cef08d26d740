namespace LANTAVIA.Enums;

public enum enumWeightBasicChargeMethod
{
    /// <summary>
    /// Zero means no charge method is chosen.
    /// </summary>
    Undefined = 0,
    AtConsignmentLevel = 1,
    ChargedPerProduct = 2,
    ChargedPerLine = 3
}
