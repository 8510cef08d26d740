namespace LANTAVIA.Enums
{
    /// <summary>
    /// Holder that entity files import with `using static`; the enums themselves sit at namespace level.
    /// </summary>
    public static class enEnums
    {
    }
}
