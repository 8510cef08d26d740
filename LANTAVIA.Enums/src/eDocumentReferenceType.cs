/// <summary>
/// One numbering covers debtor, creditor, general ledger, stock and bank references, from 1 to 31
/// with no gaps. Each number names exactly one document kind, so a value read back depends on these
/// assignments staying fixed. Adding a kind means taking 32 or above rather than reusing a number.
/// </summary>
public enum eDocumentReferenceType
{
    Debtor_Invoice = 1,
    Journal = 2,
    Debtor_Receipt = 3,
    Credit = 4,
    UnAllocatedCash = 5,
    UnAllocatedDiscount = 6,
    Creditor_Payment = 7,
    Creditor_Invoice = 8,
    UnAllocated_Payment = 9,
    Creditor_AdjustmentNote = 10,
    Creditor_Journal = 11,
    Debtor_Journal = 12,
    Debtor_InitialLoading = 13,
    Creditor_InitialLoading = 14,
    ReconciliationExtra = 15,
    PromptPayment = 16,
    AssetDepreciation = 17,
    Manual_Entry = 18,
    Creditor_Payment_AutoEFT = 19,
    DebtorUnallocatedAdjustment = 20,
    CreditorUnallocatedAdjustment = 21,
    SalesOrder = 22,
    SalesOrderTransfer = 23,
    PurchaseOrderReceived = 24,
    PurchaseOrderTransfer = 25,
    StockAdjustment = 26,
    Stocktake = 27,
    StockMovement = 28,
    StockRevaluation = 29,
    PurchaseOrderInvoiced = 30,
    BankDeposit = 31,
    // Names the callers use for the members above.
    CreditorInvoice = Creditor_Invoice, CreditorAdjustmentNote = Creditor_AdjustmentNote,
    // Names the callers use for the members above.
    CashReceipt = Debtor_Receipt, PromptPay = PromptPayment,
    CreditorAutoEFT = Creditor_Payment_AutoEFT,
    // Members the callers use that the list above did not hold.
    Creditor = 32,
    CashJournal = 33
}
