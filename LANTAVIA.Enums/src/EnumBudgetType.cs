/// <summary>
/// Two budget kinds; Debtor is 0, so it is the default value.
/// </summary>
public enum EnumBudgetType
{
    Debtor = 0,
    Creditor = 1,
}
