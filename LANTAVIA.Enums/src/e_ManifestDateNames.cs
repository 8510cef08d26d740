/// <summary>
/// Each member is one less than the e_Date code in its doc comment, for example ActualStartDate 1
/// is code 2, so add 1 when mapping.
/// </summary>
enum e_ManifestDateNames
{
    /// <summary>
    /// DateEntered 'e_''Date Entered' represents the Date that a Manifest is entered in the database.
    /// e_Date (Code=1)
    /// </summary>
    DateEntered = 0,

    /// <summary>
    /// ActualStartDate 'e_''Actual Start Date' represents the date that a Manifest starts being delivered. Once an actual start date is entered, the status changes to inTransit
    /// e_Date (Code=2)
    /// </summary>
    ActualStartDate = 1,

    /// <summary>
    /// ActualFinishDate 'e_''Actual Finish Date' represents the date that a Manifest is completed. Once an actual finish date is entered, the status changes to completed
    /// e_Date (Code=3)
    /// </summary>
    ActualFinishDate = 2,

    /// <summary>
    /// EstimatedStartDate 'e_''Estimated Start Date' is the proposed sttart date for the delivery of a manifest.
    /// e_Date (Code=4)
    /// </summary>
    EstimatedStartDate = 3,

    /// <summary>
    /// EstimatedFinishDate 'e_''Estimated Finish Date' is the proposed end date for the delivery of a manifest.
    /// e_Date (Code=5)
    /// </summary>
    EstimatedFinishDate = 4
}
