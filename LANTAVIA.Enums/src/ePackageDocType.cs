/// <summary>
/// Starts at 1; 0 is not a document type.
/// </summary>
public enum ePackageDocType
{
    MFGJob = 1,
    SalesOrder = 2,
    PurchaseOrder = 3,
    BatchCard = 4,
    PurchaseCredit = 5,
    CustomerOrder = 6,
    StockReceipt = 7,
    // Members the callers use that the list above did not hold.
    StockTransfer = 8
}
