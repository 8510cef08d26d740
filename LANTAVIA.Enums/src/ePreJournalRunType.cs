/// <summary>
/// Four run kinds numbered 1–4; the default 0 matches none of them.
/// </summary>
public enum ePreJournalRunType
{
    Debtors = 1,
    Creditor = 2,
    All = 3,
    Inventory = 4,
}
