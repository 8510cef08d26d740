namespace LANTAVIA.Enums
{
    /// <summary>
    /// Unknown is 0, so an unset field reads as Unknown.
    /// </summary>
    public enum enumImportSaveErrorsFileType
    {
        Unknown = 0,
        CSVForExcelOnly = 1,
        FlatText = 2, // Stuff it into a csv - this typically does not cater for multiple lines in a single cell
        // Members the callers use that the list above did not hold.
        CSV_RFC4180 = 3, CSV_Simple = 4
    }
}
