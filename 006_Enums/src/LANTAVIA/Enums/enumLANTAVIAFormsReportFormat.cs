namespace LANTAVIA.Enums
{
    /// <summary>
    /// DataWizard is 10, so 2 to 9 have no name.
    /// </summary>
    public enum enumLANTAVIAFormsReportFormat
    {
        Unknown = 0,
        Legacy = 1,     // Forms Custom Master LANTAVIA
        DataWizard = 10 // Dev Express
    }
}
