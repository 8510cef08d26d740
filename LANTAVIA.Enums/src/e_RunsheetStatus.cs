public enum e_RunsheetStatus
{
    /// <summary>
    /// Cancelled is -1.
    /// </summary>
    Cancelled   = -1,
    Entered     = 1,
    Completed   = 2,
    Invoiced    = 3,

    /// <summary>
    /// Imported runsheets from an external system
    /// </summary>
    Imported = 4
}
