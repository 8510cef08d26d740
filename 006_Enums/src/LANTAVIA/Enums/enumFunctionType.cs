namespace LANTAVIA.Enums
{
    /// <summary>
    /// The values are spaced out: 0, 2, 10, 20 and 21.
    /// </summary>
    public enum enumFunctionType
    {
        Unknown = 0,
        MenuFunction = 2,
        ClientManagedFunction = 10,
        WebMenuFunction = 20,   // Not used in database
        WebSecurityFunction = 21
    }
}
