/// <summary>
/// Pick methods are numbered 1–11; Unknown is 0, so a field that is never set reads as Unknown.
/// </summary>
public enum EnumPickMethod
{
    Unknown = 0,
    FIFO = 1,
    BinRangesRanking = 2,
    MatchesFullPickQty = 3,
    MatchesFullPallet = 4,
    PickClean = 5,
    DateUseBy = 6,
    DateManufactured = 7,
    ReceiptDate = 8,
    MinimumShelfLife = 9,
    PickFace = 10,
    BinFullPick = 11,
}
