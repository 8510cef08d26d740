namespace LANTAVIA.Enums
{
    /// <summary>
    /// DataWizard is 10, so 2 to 9 have no name.
    /// </summary>
    public enum enumLANTAVIAFormsReportFormat
    {
        Unknown = 0,
        Legacy = 1,     // Forms Custom Master LANTAVIA
        DataWizard = 10, // Dev Express
        // Names the callers use for the members above.
        None = Unknown,
        // Members the callers use that the list above did not hold.
        MELNEREXForm = 11, PrintXML = 12, MultiPresentationClientReport = 13,
        cLANTAVIAFormsReportFormat_RDLC = 14
    }
}
