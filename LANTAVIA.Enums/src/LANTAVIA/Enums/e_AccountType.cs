/*
 * Splits accounts into balance sheet (1) and profit and loss (2).
 */
namespace LANTAVIA.Enums
{
    public enum e_AccountType
    {
        BalanceSheet = 1,
        ProfitAndLoss = 2
    }
}
