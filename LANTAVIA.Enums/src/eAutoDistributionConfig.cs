/// <summary>
/// Nine distribution configurations numbered 1–9 with no gaps; 0 has no name.
/// </summary>
public enum eAutoDistributionConfig
{
    CreditorInvoices = 1,
    CreditorPayments = 2,
    CreditorsJournal = 3,
    DebtorsInvoices = 4,
    DebtorsJournal = 5,
    CashReceipt = 6,
    PromptPayment = 7,
    AccountReconciliation = 8,
    Inventory = 9,
}
