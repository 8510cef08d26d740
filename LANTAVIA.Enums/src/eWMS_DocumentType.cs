/// <summary>
/// Warehouse document kinds, one to four, with no zero member.
/// </summary>
public enum eWMS_DocumentType
{
    CustomerOrder       = 1,
    StockReceipt        = 2,
    ServiceCharge       = 3,
    ServiceCredit       = 4
}
