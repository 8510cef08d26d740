/// <summary>
/// Processing mode for Sales / Customer order
/// </summary>
public enum eSalesOrderProcessMode
{
    /// <summary>
    /// The values are stored, so keep them.
    /// </summary>
    Order           = 1,
    Despatch        = 2,
    Invoice         = 3,
    CreditNote      = 4,
    Quote           = 5,
    Forecast        = 6,
    Template        = 7,
    // Members the callers use that the list above did not hold.
    CANCELLING_EDIT = 8, TAKING_ORDERS_V1 = 9, TAKING_ORDERS_V2 = 10
}
