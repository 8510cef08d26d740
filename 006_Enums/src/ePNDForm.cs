/// <summary>
/// Values run from 1 to 7 in sequence and do not match the form numbers in the names.
/// </summary>
public enum ePNDForm
{
    PNDForm1a = 1,
    PNDForm1aEx = 2,
    PNDForm2 = 3,
    PNDForm3 = 4,
    PNDForm2a = 5,
    PNDForm3a = 6,
    PNDForm53 = 7,
}
