namespace LANTAVIA.Enums
{
    /// <summary>
    /// Outcome of a notification/event export run (clsCreateNotification).
    /// </summary>
    public enum eEventExportResultType
    {
        Successful = 1,
        Warning = 2,
        Failure = 3
    }
}
