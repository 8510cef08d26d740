public enum eTraceableWhen
{
    /// <summary>
    /// InAndOut is 3, which equals InOnly 1 plus OutOnly 2, but the type is not a Flags enum.
    /// </summary>
    InOnly          = 1,
    OutOnly         = 2,
    InAndOut        = 3,
    // Names the callers use for the members above.
    Both = InAndOut,
    // Members the callers use that the list above did not hold.
    Sale = 4
}
