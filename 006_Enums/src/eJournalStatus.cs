/// <summary>
/// Entered = 0; Cancelled = 1 sits between Entered and Updated.
/// </summary>
public enum eJournalStatus
{
    Entered = 0,
    Cancelled = 1,
    Updated = 2,
    Distributed = 3,
    // Names the callers use for the members above.
    JS_CANCELLED = Cancelled, JS_DISTRIBUTED = Distributed, JS_ENTERED = Entered,
    JS_UPDATED = Updated,
    // Members the callers use that the list above did not hold.
    Saved = 4, Reversed = 5, Open = 6
}
