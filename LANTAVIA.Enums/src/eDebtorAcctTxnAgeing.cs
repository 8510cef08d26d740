/// <summary>
/// AccountBalance = -1 is outside the ageing buckets 0 to 4.
/// </summary>
public enum eDebtorAcctTxnAgeing
{
    AccountBalance = -1,
    Current = 0,
    ThirtyDays = 1,
    SixtyDays = 2,
    NinetyDays = 3,
    OneTwentyPlusDays = 4,
    // Names the callers use for the members above.
    eThirtyDays = ThirtyDays, eSixtyDays = SixtyDays, eNinetyDays = NinetyDays,
    eCurrent = Current,
    // Names the callers use for the members above.
    eHundredTwentyDays = OneTwentyPlusDays,
    // Members the callers use that the list above did not hold.
    eLastYear = 5
}
