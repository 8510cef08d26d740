/// <summary>
/// Five mapping targets numbered 0–4; the first, at 0, is the default value.
/// </summary>
public enum eGLMappingType
{
    GreatPlains = 0,
    GreenTree = 1,
    Warehouse = 2,
    MYOB = 3,
    Xero = 4,
}
