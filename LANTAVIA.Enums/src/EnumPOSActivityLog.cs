/// <summary>
/// Activity log kinds run 1–6, with Debugging set apart at 999; 0 has no name.
/// </summary>
public enum EnumPOSActivityLog
{
    ExecuteFunction = 1,
    OpenTill = 2,
    VoidOrder = 3,
    SwitchMode = 4,
    ExecuteTextboxFunction = 5,
    DiscountGiven = 6,
    Debugging = 999
}
