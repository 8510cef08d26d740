/// <summary>
/// Cancelled is -1; Quoted is 0 and therefore the default value.
/// </summary>
public enum eCNQuoteStatus
{
    Cancelled = -1,
    Quoted = 0,
    Accepted = 1,
}
