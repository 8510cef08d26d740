namespace LANTAVIA.Enums;

public enum enumWeightBasicChargeMethod
{
    /// <summary>
    /// Zero means no charge method is chosen.
    /// </summary>
    Undefined = 0,
    AtConsignmentLevel = 1,
    ChargedPerProduct = 2,
    ChargedPerLine = 3,
    // Names the callers use for the members above.
    PerConsignment = AtConsignmentLevel, PerConsignmentLine = ChargedPerLine,
    PerChargeableProduct = ChargedPerProduct, None_1 = AtConsignmentLevel,
    Use_Num_Weight_Based_Products_2 = ChargedPerProduct,
    UseNumberOfWeightBasedLines_3 = ChargedPerLine,
    // Members the callers use that the list above did not hold.
    ENTER_WEIGHT_BASIC_CHARGE = 4
}
