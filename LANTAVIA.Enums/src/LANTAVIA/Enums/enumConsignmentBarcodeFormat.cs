namespace LANTAVIA.Enums
{
    /// <summary>
    /// Lower-case names are used as they stand. undefined is 0.
    /// </summary>
    public enum enumConsignmentBarcodeFormat
    {
        undefined = 0,
        eParcel = 1,
        tollipec = 2,
        tollpriority = 3,
        // Names the callers use for the members above.
        AusPost = eParcel, IPEC = tollipec,
        // Members the callers use that the list above did not hold.
        Toll = 4, TNT = 5, Normal = 6
    }
}
