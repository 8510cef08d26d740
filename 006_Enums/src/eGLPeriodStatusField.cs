/// <summary>
/// Starts at 1; each value names one status field.
/// </summary>
public enum eGLPeriodStatusField
{
    PeriodStatus = 1,
    DebtorsReceiptsStatus = 2,
    DebtorsInvoicingStatus = 3,
    CreditorsInvoicesStatus = 4,
    CreditorsPaymentsStatus = 5,
    CreditorStatus = 6,
    DebtorStatus = 7,
}
