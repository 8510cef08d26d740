/// <summary>
/// Runs from 1 to 16 with no gaps; the forecast kinds follow the actual document kinds.
/// </summary>
public enum eForecastDocumentType
{
    SalesOrder = 1,
    PurchaseOrder = 2,
    MFGJobIssue = 3,
    MFGJobComplete = 4,
    BatchCardIssue = 5,
    BatchCardComp = 6,
    Initial = 7,
    Closing = 8,
    SalesForecast = 9,
    PurchaseForecast = 10,
    BatchForecastIssue = 11,
    BatchForecastComp = 12,
    DailyAvarageForecast = 13,
    // Members the callers use that the list above did not hold.
    Product = 14, Stock = 15, CalcStockMovement = 16
}
