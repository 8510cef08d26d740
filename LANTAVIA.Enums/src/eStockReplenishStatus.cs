/// <summary>
/// Replenishment states one to three: Entered, Generated, Despatched.
/// </summary>
public enum eStockReplenishStatus
{
    Entered     = 1,
    Generated   = 2,
    Despatched  = 3
}
