/// <summary>
/// Five product filters numbered 1–5; a default 0 matches none of them.
/// </summary>
public enum eProdSearchType
{
    AllProducts = 1,
    PurchasedProducts = 2,
    ManufacturedProducts = 3,
    SalesProducts = 4,
    InventoryProducts = 5,
}
