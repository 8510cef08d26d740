namespace LANTAVIA.Enums
{
    /// <summary>
    /// The MELNEREX kinds start at 10, so 4 to 9 have no name.
    /// </summary>
    public enum enumMELNEREXInputDataSourceType
    {
        Unknown = 0,
        SQLView = 1,
        SQLStoredProcedure = 2,
        DevExpressQueryBuilder = 3,
        MELNEREXBuilder = 10,    // ie the dynamic MELNEREX created components  
        MELNEREXReport = 11, // ie the dynamic MELNEREX created reports
        // Names the callers use for the members above.
        MELNEREX_BUILDER_QUERY = MELNEREXBuilder, MELNEREX_REPORT_QUERY = MELNEREXReport,
        PROCEDURE = SQLStoredProcedure,
        // Members the callers use that the list above did not hold.
        TABLE = 12
    }
}
