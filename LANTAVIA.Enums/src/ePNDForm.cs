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
    // Names the callers use for the members above.
    ภงด_1ก = PNDForm1a, ภงด_1ก_Expatration = PNDForm1aEx, ภงด_2 = PNDForm2, ภงด_3 = PNDForm3,
    ภงด_2ก = PNDForm2a, ภงด_3ก = PNDForm3a, ภงด_53 = PNDForm53
}
