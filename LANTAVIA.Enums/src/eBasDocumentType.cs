/// <summary>
/// Seven document kinds numbered 0–6; ManualBAS is 0 and so the default.
/// </summary>
public enum eBasDocumentType
{
    ManualBAS = 0,
    DebtorInvoice = 1,
    CreditorInvoice = 2,
    DebtorAdjustmentNote = 3,
    CreditorAdjustmentNote = 4,
    BankReconciliationExtraItem = 5,
    PromptPayment = 6,
}
