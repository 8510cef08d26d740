/// <summary>
/// Two export kinds; LocalSub is 0 and therefore the default value.
/// </summary>
public enum eCreditor_Export_Type
{
    LocalSub = 0,
    Linehaul = 1,
}
