/// <summary>
/// None is 0; the other members match their form numbers 2, 3, 53 and 54.
/// </summary>
public enum ePNDType
{
    None = 0,
    PND2 = 2,
    PND3 = 3,
    PND53 = 53,
    PND54 = 54
}
