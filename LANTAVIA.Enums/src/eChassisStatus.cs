/// <summary>
/// Ten chassis states numbered 1–10 without gaps; 0 has no name.
/// </summary>
public enum eChassisStatus
{
    CreditNote = 1,
    Invoice = 2,
    InStock = 3,
    Consignment = 4,
    OnOrder = 5,
    Production = 6,
    Repair = 7,
    Scrapped = 8,
    Returned = 9,
    Void = 10,
}
