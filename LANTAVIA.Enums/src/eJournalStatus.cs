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
    // A posted journal is Updated (Saved); a reversed one is open to posting again (Reversed, Open),
    // as the creditor journal's Open/Updated pair and the debtor journal's Reversed/Saved pair set it.
    Saved = Updated, Reversed = Entered, Open = Entered
}
