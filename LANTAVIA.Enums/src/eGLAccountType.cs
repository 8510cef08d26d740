/// <summary>
/// Two account kinds numbered 1–2; the default 0 is neither of them.
/// </summary>
public enum eGLAccountType
{
    BalanceAccount = 1,
    ProfitAndLossAccount = 2,
}
