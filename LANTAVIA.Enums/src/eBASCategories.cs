/// <summary>
/// G codes keep their own number up to 18, and W01 through _07D continue at 19–34. Two aliases
/// reuse 14 and 18, so ToString on those values may give either name.
/// </summary>
public enum eBASCategories
{
    G01 = 1,
    G02 = 2,
    G03 = 3,
    G04 = 4,
    G07 = 7,
    G10 = 10,
    G11 = 11,
    G13 = 13,
    G14 = 14,
    G15 = 15,
    G18 = 18,
    W01 = 19,
    W02 = 20,
    W03 = 21,
    W04 = 22,
    _01C = 23,
    _01D = 24,
    _01E = 25,
    _01F = 26,
    _01G = 27,
    _05A = 28,
    _05B = 29,
    _06A = 30,
    _06B = 31,
    _007 = 32,
    _07C = 33,
    _07D = 34,
    // Names the callers use for the members above.
    Zahlungsbedingungen = G14, Mahnstopp = G18
}
