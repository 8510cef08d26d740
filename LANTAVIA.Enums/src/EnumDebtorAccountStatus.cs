/// <summary>
/// Debtor account states run 0–5; Open is 0 and therefore the default value.
/// </summary>
public enum EnumDebtorAccountStatus
{
    Open = 0,
    Closed = 1,
    OnHold = 2,
    In_Legal = 3,
    In_Administration = 4,
    SupportHold = 5,
}
