/// <summary>
/// Three results: None is 0 and the default, then Warning 1 and Stop 2.
/// </summary>
public enum EnumPalletQuantityValidationResultType
{
    None = 0,
    Warning = 1,
    Stop = 2,
}
