/// <summary>
/// Entered = 0; Cancelled = 1 sits between Entered and Updated.
/// </summary>
public enum eJournalStatus
{
    Entered = 0,
    Cancelled = 1,
    Updated = 2,
    Distributed = 3,
}
