/// <summary>
/// SalesOrder is 1 and PurchaseOrder is 2; a zero value has no name.
/// </summary>
public enum ePalletTrackingReferenceType
{
    SalesOrder = 1,
    PurchaseOrder = 2,
}
