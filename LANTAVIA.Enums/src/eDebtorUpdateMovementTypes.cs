/// <summary>
/// Starts at 1; ordering differs from the creditor movement types.
/// </summary>
public enum eDebtorUpdateMovementTypes
{
    Invoices = 1,
    Credits = 2,
    SettlementDiscounts = 3,
    Receipts = 4,
    Journals = 5,
    WithholdingTax = 6,
    Adjustments = 7,
    // Names the callers use for the members above.
    CashReceipts = Receipts,
    // Members the callers use that the list above did not hold.
    UnallocatedCash = 8
}
