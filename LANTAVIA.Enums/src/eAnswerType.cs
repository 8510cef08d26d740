/// <summary>
/// Value 9 is skipped; Signature is 10, so a cast of 9 is not a named member.
/// </summary>
public enum eAnswerType
{
    Text = 1,
    YesNo = 2,
    Numeric = 3,
    Range = 4,
    SingleMultipleChoice = 5,
    ManyMultipleChoice = 6,
    Checkbox = 7,
    Datetime = 8,
    Signature = 10,
    // Names the callers use for the members above.
    Yes_No = YesNo,
    // Names the callers use for the members above.
    Integer = Numeric, Decimal = Numeric
}
