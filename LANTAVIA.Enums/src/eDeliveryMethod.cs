/// <summary>
/// Values are powers of two; Email_Print is its own value 8, not Email plus Print (5).
/// </summary>
public enum eDeliveryMethod
{
    Print = 1,
    EDI = 2,
    Email = 4,
    Email_Print = 8,
}
