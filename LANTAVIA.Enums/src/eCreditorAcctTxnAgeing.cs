/// <summary>
/// Ageing periods run 0–4, with AccountBalance at -1; Current, at 0, is the default.
/// </summary>
public enum eCreditorAcctTxnAgeing
{
    AccountBalance = -1,
    Current = 0,
    ThirtyDays = 1,
    SixtyDays = 2,
    NinetyDays = 3,
    OneTwentyPlusDays = 4,
}
