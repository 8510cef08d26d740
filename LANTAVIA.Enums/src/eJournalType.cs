/// <summary>
/// Runs from 1 to 25 with no gaps. Reversal kinds such as GeneralJournalReverse and
/// PayrollJournal_Reverse have their own numbers, so each journal kind maps to exactly one value.
/// </summary>
public enum eJournalType
{
    DebtorsInvoices = 1,
    CreditorPayments = 2,
    StandingJournal = 3,
    ReverseJournal = 4,
    CashReceipt = 5,
    DebtorsJournal = 6,
    GeneralJournal = 7,
    CreditorInvoices = 8,
    CreditorsJournal = 9,
    YearEnd = 10,
    GeneralJournalReverse = 11,
    DebtorAdjustmentNote = 12,
    CreditorAdjustmentNote = 13,
    ReconciliationExtra = 14,
    PayrollJournal = 15,
    PayrollJournal_Reverse = 16,
    PromptPayment = 17,
    AssetDepreciation = 18,
    TaxJournal = 19,
    Inventory = 20,
    // Names the callers use for the members above.
    YearEndJournal = YearEnd, EOY_JOURNAL = YearEnd, CreditorsInvoices = CreditorInvoices,
    Depreciation = AssetDepreciation, CreditorsDebitNote = CreditorAdjustmentNote,
    ManualInventory = Inventory,
    // Names the callers use for the members above.
    CashbookReceipts = CashReceipt,
    // Members the callers use that the list above did not hold.
    BankReconciliation = 21, ManualBAS = 22, CashbookImports = 23, CashbookPayments = 24,
    EndOfJournalReview = 25
}
