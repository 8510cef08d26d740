/// <summary>
/// What a service credit covers, from a manual entry to a stock receipt.
/// </summary>
public enum e_ServiceCreditScope
{
    Manual = 1,
    Invoice = 2,
    CustomerOrder = 3,
    ServiceCharge = 4,
    StockReceipt = 5
}
