namespace LANTAVIA.Enums
{
    /// <summary>
    /// Names the kind of payment a withholding record refers to.
    /// </summary>
    public enum eWTReferenceType
    {
        Debtor_CashReceipt = 1,
        Creditor_Payment = 2,
        Prompt_Payment = 3,
        // Names the callers use for the members above.
        CashReceipts = Debtor_CashReceipt
    }
}
