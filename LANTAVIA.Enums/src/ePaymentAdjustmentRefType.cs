/// <summary>
/// Three reference kinds numbered 1–3; the default 0 has no name.
/// </summary>
public enum ePaymentAdjustmentRefType
{
    Debtor_CashReceipt = 1,
    Creditor_Payment = 2,
    Prompt_Payment = 3,
}
