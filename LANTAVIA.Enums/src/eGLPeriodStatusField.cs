namespace LANTAVIA.Enums;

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
    // Members the callers use that the list above did not hold.
    GLStatus = 8, Debtors = 9, InventoryStatus = 10, FA_Status = 11, FMS_GLStatusID = 12,
    Open = 13, GPSF_DEBTORS = 14, PurchasesLedger = 15
}
