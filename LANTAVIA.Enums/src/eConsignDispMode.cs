/// <summary>
/// Six display modes numbered 0–5; Normal is 0 and therefore the default.
/// </summary>
public enum eConsignDispMode
{
    Normal = 0,
    Pricing = 1,
    Quote = 2,
    ZeroCost = 3,
    Consolidated = 4,
    ReturnRequest = 5,
}
