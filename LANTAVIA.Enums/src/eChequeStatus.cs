/// <summary>
/// Starts at 1; 0 is not a cheque status.
/// </summary>
public enum eChequeStatus
{
    Available = 1,
    Reserved = 2,
    Used = 3,
    Void = 4,
    Cancelled = 5,
    // Members the callers use that the list above did not hold.
    Current = 6
}
