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
    Template        = 7
}
